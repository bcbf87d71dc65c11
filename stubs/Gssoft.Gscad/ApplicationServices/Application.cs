// Stand-in of the GstarCAD managed API (namespaces Gssoft.Gscad.ApplicationServices and .Core), written for this
// project: the application (Idle event, system variables, documents) and documents. The CAD itself is not here:
// the host program (stubs/GcadHost, gcad.exe) drives it through HostSession (hooks described in the README,
// "The CAD host stand-in gcad.exe").
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.EditorInput;

namespace Gssoft.Gscad.ApplicationServices.Core
{
    public class Application
    {
        private static readonly Dictionary<string, object> mSysVars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
        {
            { "FONTALT", "simplex.shx" },
            { "BACKGROUNDPLOT", (short)2 },
            { "FILEDIA", (short)1 },
            { "CMDECHO", (short)1 },
            { "DWGPREFIX", "" },
            { "PRODUCT", "GstarCAD" },
        };

        internal static readonly DocumentCollection mDocuments = new DocumentCollection();
        internal static EventHandler mIdle;

        protected Application()
        {
        }

        public static event EventHandler Idle
        {
            add { mIdle += value; }
            remove { mIdle -= value; }
        }

        public static DocumentCollection DocumentManager { get { return mDocuments; } }

        public static object GetSystemVariable(string name)
        {
            lock (mSysVars)
            {
                if (mSysVars.TryGetValue(name, out object value)) return value;
            }
            throw new Exception("eInvalidInput: unknown system variable " + name);
        }

        public static void SetSystemVariable(string name, object value)
        {
            lock (mSysVars)
            {
                mSysVars[name] = value;
            }
        }
    }
}

namespace Gssoft.Gscad.ApplicationServices
{
    public sealed class Application : Core.Application
    {
        private Application()
        {
        }
    }

    public sealed class Document
    {
        internal Document(string name, Database db)
        {
            Name = name;
            Database = db;
            Editor = new Editor(this);
        }

        public string Name { get; }
        public Database Database { get; private set; }
        public Editor Editor { get; }

        public void CloseAndDiscard()
        {
            Core.Application.mDocuments.Remove(this);
            if (HostApplicationServices.WorkingDatabase == Database) HostApplicationServices.WorkingDatabase = null;
            Database.Dispose();
        }

        // Queues the text as typed input: the host runs it as commands once the current command returns.
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand)
        {
            HostSession.Queue(command);
        }
    }

    public sealed class DocumentCollection : IEnumerable
    {
        private readonly List<Document> mDocs = new List<Document>();

        internal DocumentCollection()
        {
        }

        public Document MdiActiveDocument { get; set; }

        // Opens a drawing (the stand-in's text drawing file under the given name) and makes it the active document.
        public object AppContextOpenDocument(string fileName)
        {
            Database db = new Database(false, false);
            db.ReadDwgFile(fileName, FileShare.ReadWrite, true, "");
            return Add(new Document(Path.GetFullPath(fileName), db));
        }

        // A new empty drawing named DrawingN.dwg.
        public Document Add(string templateFileName)
        {
            string name = "Drawing" + (mDocs.Count + 1) + ".dwg";
            return Add(new Document(name, new Database(true, false)));
        }

        private Document Add(Document doc)
        {
            mDocs.Add(doc);
            MdiActiveDocument = doc;
            return doc;
        }

        internal void Remove(Document doc)
        {
            mDocs.Remove(doc);
            if (MdiActiveDocument == doc) MdiActiveDocument = mDocs.LastOrDefault();
        }

        public IEnumerator GetEnumerator()
        {
            return mDocs.ToList().GetEnumerator();
        }
    }

    // The hooks the host program uses to play the CAD's part (README, "The CAD host stand-in gcad.exe"): where the command
    // line reads and writes, the queue of typed input (SendStringToExecute), the Idle event and quitting.
    public static class HostSession
    {
        private static readonly Queue<string> mQueued = new Queue<string>();

        // Typed input: the host's standard input unless set otherwise.
        public static TextReader Input { get; set; } = Console.In;

        // Command line output (Editor.WriteMessage, prompts).
        public static TextWriter Output { get; set; } = Console.Out;

        // Set when "quit" was asked for, by SendStringToExecute or typed; the host ends.
        public static bool QuitRequested { get; set; }

        internal static void Queue(string text)
        {
            lock (mQueued)
            {
                // Each line of the text is one input; a trailing newline ends the last one.
                string[] lines = text.Replace("\r", "").Split('\n');
                for (int i = 0; i < lines.Length; i++)
                {
                    if (i == lines.Length - 1 && lines[i].Length == 0) break;
                    mQueued.Enqueue(lines[i]);
                }
            }
        }

        // The next line of input: queued text first (SendStringToExecute), then Input; null at the end of input.
        public static string ReadLine()
        {
            string line;
            lock (mQueued)
            {
                line = mQueued.Count > 0 ? mQueued.Dequeue() : null;
            }
            if (line == null) line = Input.ReadLine();
            return line;
        }

        // Raises Application.Idle once for every handler subscribed now (handlers may unsubscribe themselves).
        public static void RaiseIdle()
        {
            EventHandler handlers = Core.Application.mIdle;
            if (handlers == null) return;
            foreach (EventHandler h in handlers.GetInvocationList().Cast<EventHandler>())
            {
                h(null, EventArgs.Empty);
            }
        }

        // Opens the first empty drawing (Drawing1.dwg) as the CAD does at start.
        public static Document NewDocument()
        {
            return Core.Application.DocumentManager.Add("");
        }
    }
}
