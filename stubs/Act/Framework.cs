// Stand-in for the CRM host's Act.Framework: the records (contacts, companies, groups, opportunities, products) held in memory.
using System.Collections.Generic;

namespace Act.Framework
{
    /// <summary>The CRM's database session: the user's own record ("My Record").</summary>
    public class ActFramework
    {
        public Contact CurrentUser { get; set; }
    }

    /// <summary>A record whose fields are read and written by their display names; edits stay pending until Update.</summary>
    public abstract class Entity
    {
        private readonly Dictionary<string, object> saved = new Dictionary<string, object>(System.StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, object> pending = new Dictionary<string, object>(System.StringComparer.OrdinalIgnoreCase);

        public object this[string displayName]
        {
            get
            {
                object value;
                if (pending.TryGetValue(displayName, out value) || saved.TryGetValue(displayName, out value))
                    return value;
                return null;
            }
            set { pending[displayName] = value; }
        }

        public bool IsDirty { get { return pending.Count > 0; } }

        public void Update()
        {
            foreach (KeyValuePair<string, object> field in pending)
                saved[field.Key] = field.Value;
            pending.Clear();
        }
    }

    public class Contact : Entity
    {
        public List<Company> Companies { get; } = new List<Company>();
        public List<Group> Groups { get; } = new List<Group>();
        public List<Opportunity> Opportunities { get; } = new List<Opportunity>();
    }

    public class Company : Entity
    {
        public List<Contact> Contacts { get; } = new List<Contact>();
        public List<Group> Groups { get; } = new List<Group>();
        public List<Opportunity> Opportunities { get; } = new List<Opportunity>();
    }

    public class Group : Entity
    {
        public List<Contact> Contacts { get; } = new List<Contact>();
        public List<Company> Companies { get; } = new List<Company>();
        public List<Opportunity> Opportunities { get; } = new List<Opportunity>();
    }

    public class Opportunity : Entity
    {
        public List<Contact> Contacts { get; } = new List<Contact>();
        public List<Company> Companies { get; } = new List<Company>();
        public List<Group> Groups { get; } = new List<Group>();
        public List<Product> Products { get; } = new List<Product>();
    }

    /// <summary>One product line of an opportunity.</summary>
    public class Product : Entity
    {
    }
}
