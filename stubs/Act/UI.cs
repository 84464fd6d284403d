// Stand-in for the CRM host's Act.UI: the application window's current view and the plugin interface.
using Act.Framework;

namespace Act.UI
{
    /// <summary>The running CRM as plugins and layout controls see it.</summary>
    public class ActApplication
    {
        public ActApplication(ActFramework framework)
        {
            ActFramework = framework;
        }

        public ActFramework ActFramework { get; }

        /// <summary>The view the user has open (contact, company, group or opportunity detail).</summary>
        public ActView CurrentView { get; set; }
    }

    /// <summary>A detail view showing one record.</summary>
    public class ActView
    {
        public ActView(Entity currentRecord)
        {
            CurrentRecord = currentRecord;
        }

        public Entity CurrentRecord { get; set; }

        /// <summary>Saves the edits made to the record shown.</summary>
        public void SaveCurrentRecord()
        {
            if (CurrentRecord != null)
                CurrentRecord.Update();
        }
    }

    /// <summary>What the CRM calls on each plugin it loads from its Plugins folder.</summary>
    public interface IPlugin
    {
        void OnLoad(ActApplication application);
        void OnUnLoad();
    }
}
