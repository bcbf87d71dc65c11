// Stand-in of the GstarCAD managed API (namespace Gssoft.Gscad.Runtime), written for this project so that the
// 003_Dwg2Ugm plug-in can run without the CAD: disposable/RX base classes, RX class names, command attributes and
// the extension-application interface the host program (stubs/GcadHost, gcad.exe) looks for.
using System;
using System.Collections.Generic;

namespace Gssoft.Gscad.Runtime
{
    public class DisposableWrapper : IDisposable
    {
        public bool IsDisposed { get; private set; }

        public void Dispose()
        {
            if (IsDisposed) return;
            IsDisposed = true;
            DeleteUnmanagedObject();
            GC.SuppressFinalize(this);
        }

        protected virtual void DeleteUnmanagedObject()
        {
        }
    }

    public class RXObject : DisposableWrapper
    {
        // The CAD class name of the object; DatabaseServices objects report their AcDb names.
        public virtual RXClass GetRXClass()
        {
            return RXClass.GetClass(GetType());
        }
    }

    public class RXClass : RXObject
    {
        private static readonly Dictionary<string, RXClass> mByName = new Dictionary<string, RXClass>();

        public string Name { get; }

        private RXClass(string name)
        {
            Name = name;
        }

        // One RXClass per name, as in the CAD, so classes compare by reference too.
        public static RXClass GetClass(string name)
        {
            lock (mByName)
            {
                if (!mByName.TryGetValue(name, out RXClass c))
                {
                    c = new RXClass(name);
                    mByName[name] = c;
                }
                return c;
            }
        }

        public static RXClass GetClass(Type type)
        {
            return GetClass(type.Name);
        }

        public override RXClass GetRXClass()
        {
            return GetClass("AcRxClass");
        }

        public override string ToString()
        {
            return Name;
        }
    }

    [Flags]
    public enum CommandFlags
    {
        Modal = 0,
        Transparent = 1,
        Redraw = 4,
        Session = 0x200000,
    }

    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public sealed class CommandMethodAttribute : Attribute
    {
        public string GlobalName { get; }

        public CommandMethodAttribute(string globalName)
            : this(globalName, CommandFlags.Modal)
        {
        }

        public CommandMethodAttribute(string globalName, CommandFlags flags)
        {
            GlobalName = globalName;
        }
    }

    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public sealed class CommandClassAttribute : Attribute
    {
        public CommandClassAttribute(Type type)
        {
        }
    }

    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }
}
