/*
 * Supplies graphics code with a fixed Context: it returns the database given at construction, with
 * boundary clipping and PostScript output off and plot generation on.
 */
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.GraphicsInterface;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    public class ResolverMainContext : Context
    {
        private Database mDatabase = null;

        /// <summary>
        /// The database is stored as given and returned unchanged by the Database property.
        /// </summary>
        public ResolverMainContext(Database _db)
        {
            mDatabase = _db;
        }

        public override Database Database
        {
            get
            {
                return this.mDatabase;
            }
        }

        public override bool IsBoundaryClipping
        {
            get
            {
                return false;
            }
        }

        public override bool IsPostScriptOut
        {
            get
            {
                return false;
            }
        }

        public override bool IsPlotGeneration
        {
            get
            {
                return true;
            }
        }
    }
}
