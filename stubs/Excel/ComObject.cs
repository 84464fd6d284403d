// Stands in for the spreadsheet host's interop (Microsoft.Office.Interop.Excel): hands objects out as COM objects.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>
    /// Wraps a managed object in a small native IUnknown so that Mono gives a COM object for it,
    /// which callers can release with Marshal.ReleaseComObject like the host's objects.
    /// </summary>
    internal static class ComObject
    {
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        private delegate int QueryInterfaceFn(IntPtr self, ref Guid iid, out IntPtr ppv);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        private delegate uint RefFn(IntPtr self);

        private class Entry
        {
            public IntPtr Unknown;
            public Type Type;
            public int Count;
            public List<IntPtr> Interfaces = new List<IntPtr>();
        }

        private static readonly QueryInterfaceFn queryInterface = QueryInterface;
        private static readonly RefFn addRef = AddRef, release = Release;
        private static readonly IntPtr vtable = MakeVtable();
        private static readonly Dictionary<IntPtr, Entry> live = new Dictionary<IntPtr, Entry>();
        private static readonly Guid IID_IUnknown = new Guid("00000000-0000-0000-C000-000000000046");
        private static readonly Guid IID_IDispatch = new Guid("00020400-0000-0000-C000-000000000046");
        private const int E_NOINTERFACE = unchecked((int)0x80004002);

        private static IntPtr MakeVtable()
        {
            IntPtr v = Marshal.AllocHGlobal(3 * IntPtr.Size);
            Marshal.WriteIntPtr(v, 0, Marshal.GetFunctionPointerForDelegate(queryInterface));
            Marshal.WriteIntPtr(v, IntPtr.Size, Marshal.GetFunctionPointerForDelegate(addRef));
            Marshal.WriteIntPtr(v, 2 * IntPtr.Size, Marshal.GetFunctionPointerForDelegate(release));
            return v;
        }

        // Every native object here is laid out as { vtable, Mono's CCW pointer, owning IUnknown }.
        public static T Wrap<T>(T obj) where T : class
        {
            if (obj == null)
                return null;
            IntPtr p = Marshal.AllocHGlobal(3 * IntPtr.Size);
            Marshal.WriteIntPtr(p, vtable);
            Marshal.WriteIntPtr(p, 2 * IntPtr.Size, p);
            var entry = new Entry { Unknown = Marshal.GetIUnknownForObject(obj), Type = obj.GetType(), Count = 1 };
            lock (live)
                live[p] = entry;
            object rcw = Marshal.GetObjectForIUnknown(p);
            Release(p);
            return (T)rcw;
        }

        private static int QueryInterface(IntPtr self, ref Guid iid, out IntPtr ppv)
        {
            IntPtr p = Marshal.ReadIntPtr(self, 2 * IntPtr.Size);
            ppv = IntPtr.Zero;
            if (iid == IID_IUnknown)
            {
                AddRef(p);
                ppv = p;
                return 0;
            }
            // Without IDispatch Mono passes the object in a VARIANT by this IUnknown too.
            if (iid == IID_IDispatch)
                return E_NOINTERFACE;
            Entry e;
            lock (live)
                e = live[p];
            int hr = Marshal.QueryInterface(e.Unknown, ref iid, out IntPtr itf);
            if (hr != 0)
                return hr;
            // Mono hands back its own CCW's interface as the plain object, so the interface is given
            // as a copy: our IUnknown slots, then the CCW's methods, which find the object through
            // the CCW pointer in the second field.
            Guid g = iid;
            Type t = e.Type.GetInterfaces().FirstOrDefault(i => i.GUID == g);
            int n = 3 + (t == null ? 0 : t.GetMethods().Length);
            IntPtr q = Marshal.AllocHGlobal((3 + n) * IntPtr.Size);
            IntPtr qv = q + 3 * IntPtr.Size;
            IntPtr cv = Marshal.ReadIntPtr(itf);
            Marshal.WriteIntPtr(q, qv);
            Marshal.WriteIntPtr(q, IntPtr.Size, Marshal.ReadIntPtr(itf, IntPtr.Size));
            Marshal.WriteIntPtr(q, 2 * IntPtr.Size, p);
            for (int i = 0; i < n; i++)
                Marshal.WriteIntPtr(qv, i * IntPtr.Size, Marshal.ReadIntPtr(i < 3 ? vtable : cv, i * IntPtr.Size));
            Marshal.Release(itf);
            lock (live)
                e.Interfaces.Add(q);
            AddRef(p);
            ppv = q;
            return 0;
        }

        private static uint AddRef(IntPtr self)
        {
            lock (live)
                return (uint)++live[Marshal.ReadIntPtr(self, 2 * IntPtr.Size)].Count;
        }

        // The lock is never held while calling into Mono's COM interop, whose own lock the
        // finalizer thread may hold when it releases a COM object.
        private static uint Release(IntPtr self)
        {
            IntPtr p = Marshal.ReadIntPtr(self, 2 * IntPtr.Size);
            Entry e;
            lock (live)
            {
                e = live[p];
                if (--e.Count > 0)
                    return (uint)e.Count;
                live.Remove(p);
            }
            Marshal.Release(e.Unknown);
            foreach (IntPtr q in e.Interfaces)
                Marshal.FreeHGlobal(q);
            Marshal.FreeHGlobal(p);
            return 0;
        }
    }
}
