// Stand-in of the GstarCAD managed API (namespace Gssoft.Gscad.EditorInput), written for this project: the
// command line of a document. Prompts print their message and read the answer as a line of typed input
// (HostSession.ReadLine: standard input of gcad.exe); WriteMessage prints.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Gssoft.Gscad.ApplicationServices;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;

namespace Gssoft.Gscad.EditorInput
{
    public enum PromptStatus
    {
        None = 5000,
        Other = 5028,
        OK = 5100,
        Cancel = -5002,
        Error = -5001,
    }

    public abstract class PromptOptions
    {
        protected PromptOptions(string message)
        {
            Message = message;
        }

        public string Message { get; set; }
    }

    public sealed class PromptStringOptions : PromptOptions
    {
        public PromptStringOptions(string message)
            : base(message)
        {
        }

        public string DefaultValue { get; set; } = "";
        public bool UseDefaultValue { get; set; }
    }

    public sealed class PromptPointOptions : PromptOptions
    {
        public PromptPointOptions(string message)
            : base(message)
        {
        }

        public bool AllowNone { get; set; }
    }

    public sealed class PromptSelectionOptions
    {
        public PromptSelectionOptions()
        {
        }

        public string MessageForAdding { get; set; } = "Select objects";
        public bool SingleOnly { get; set; }
        public bool SinglePickInSpace { get; set; }
    }

    public class PromptResult
    {
        internal PromptResult(PromptStatus status, string text)
        {
            Status = status;
            StringResult = text;
        }

        public PromptStatus Status { get; }
        public string StringResult { get; }

        public override string ToString()
        {
            return "(" + Status + "," + StringResult + ")";
        }
    }

    public sealed class PromptPointResult : PromptResult
    {
        internal PromptPointResult(PromptStatus status, string text, Point3d value)
            : base(status, text)
        {
            Value = value;
        }

        public Point3d Value { get; }
    }

    public abstract class SelectionSet : IEnumerable
    {
        public abstract ObjectId[] GetObjectIds();

        /// <summary>
        /// Enumerating gives the ObjectId values themselves in this stub, unlike GstarCAD's
        /// selection set, whose foreach yields SelectedObject items that carry an ObjectId.
        /// </summary>
        public IEnumerator GetEnumerator()
        {
            return GetObjectIds().GetEnumerator();
        }
    }

    internal sealed class IdSelectionSet : SelectionSet
    {
        private readonly ObjectId[] mIds;

        public IdSelectionSet(ObjectId[] ids)
        {
            mIds = ids;
        }

        public override ObjectId[] GetObjectIds()
        {
            return (ObjectId[])mIds.Clone();
        }
    }

    public sealed class PromptSelectionResult
    {
        internal PromptSelectionResult(PromptStatus status, SelectionSet value)
        {
            Status = status;
            Value = value;
        }

        public PromptStatus Status { get; }
        public SelectionSet Value { get; }
    }

    public sealed class Editor
    {
        private readonly Document mDocument;

        internal Editor(Document document)
        {
            mDocument = document;
        }

        public void WriteMessage(string message)
        {
            HostSession.Output.Write(message);
            HostSession.Output.Flush();
        }

        private string Ask(string message)
        {
            WriteMessage("\n" + (message ?? "").TrimStart('\n') + ": ");
            string line = HostSession.ReadLine();
            if (line != null) WriteMessage(line + "\n");
            return line;
        }

        // A typed line answers the prompt; end of input or a lone Escape character (or "*Cancel*") cancels it.
        public PromptResult GetString(PromptStringOptions options)
        {
            string line = Ask(options.Message);
            if (line == null || line == "\u001b" || line == "*Cancel*") return new PromptResult(PromptStatus.Cancel, "");
            if (line.Length == 0 && options.UseDefaultValue) line = options.DefaultValue;
            return new PromptResult(PromptStatus.OK, line);
        }

        // A point is typed as "x,y" or "x,y,z"; an empty line gives None when AllowNone is set.
        public PromptPointResult GetPoint(PromptPointOptions options)
        {
            while (true)
            {
                string line = Ask(options.Message);
                if (line == null || line == "\u001b" || line == "*Cancel*") return new PromptPointResult(PromptStatus.Cancel, "", Point3d.Origin);
                line = line.Trim();
                if (line.Length == 0)
                {
                    if (options.AllowNone) return new PromptPointResult(PromptStatus.None, "", Point3d.Origin);
                    continue;
                }
                double[] xyz = ParseNumbers(line);
                if (xyz != null && (xyz.Length == 2 || xyz.Length == 3))
                {
                    return new PromptPointResult(PromptStatus.OK, line, new Point3d(xyz[0], xyz[1], xyz.Length == 3 ? xyz[2] : 0));
                }
                WriteMessage("\nPoint or option keyword required.");
            }
        }

        private static double[] ParseNumbers(string text)
        {
            string[] parts = text.Split(',');
            double[] values = new double[parts.Length];
            for (int i = 0; i < parts.Length; i++)
            {
                if (!double.TryParse(parts[i].Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out values[i])) return null;
            }
            return values;
        }

        // Objects are picked by typing their handles (hexadecimal, separated by spaces or commas), or "all" for
        // every entity of model space; an empty line ends an empty selection.
        public PromptSelectionResult GetSelection(PromptSelectionOptions options)
        {
            string line = Ask(options.MessageForAdding);
            if (line == null || line == "\u001b" || line == "*Cancel*") return new PromptSelectionResult(PromptStatus.Cancel, null);
            Database db = mDocument.Database;
            List<ObjectId> ids = new List<ObjectId>();
            if (line.Trim().Equals("all", StringComparison.OrdinalIgnoreCase))
            {
                BlockTableRecord ms = db.ModelSpaceId.Target as BlockTableRecord;
                foreach (ObjectId id in ms) ids.Add(id);
            }
            else
            {
                foreach (string part in line.Split(new[] { ' ', ',', ';' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    if (!long.TryParse(part, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out long h)) continue;
                    ObjectId id = db.GetObjectId(false, new Handle(h), 0);
                    if (!id.IsNull && id.Target is Entity && !id.IsErased && !ids.Contains(id)) ids.Add(id);
                }
            }
            if (options.SingleOnly && ids.Count > 1) ids = ids.Take(1).ToList();
            if (ids.Count == 0) return new PromptSelectionResult(PromptStatus.Error, null);
            return new PromptSelectionResult(PromptStatus.OK, new IdSelectionSet(ids.ToArray()));
        }
    }
}
