using System;
using System.IO;
using Gssoft.Gscad.ApplicationServices;
using Gssoft.Gscad.ApplicationServices.Core;
using Application = Gssoft.Gscad.ApplicationServices.Core.Application;

namespace Dwg2Ugm.Src.Support
{
    public class SupportFile
    {
        #region Public Method

        /*************************************************
        * Function Description: Juege if the file is Used
        * Function Call       : none
        * Called   by         : 
        * Other    Functions  : none
        * Input    Parameter  : filePath - specific file path
        * Output   Parameter  : none
        * Return Value        : true-used,false-not used
        **************************************************/
        public static bool IsFileUsing(string filePath)
        {
            // Opening the file for append is the probe; any exception, not only a sharing
            // violation, is reported as the file being in use.
            StreamWriter fs = null;
            bool keyVal = true;
            try
            {
                fs = new StreamWriter(filePath, true);
                keyVal = false;
            }
            catch (Exception ex)
            {
                // Assumes an active document exists; with none open this line throws from inside
                // the catch block.
                Document doc = Application.DocumentManager.MdiActiveDocument;
                doc.Editor.WriteMessage(string.Format("Fail inner:{0} is occupied by other process\nStackTrace:{1}\nMessage:{2}\nString:{3}\n", filePath, ex.StackTrace, ex.Message, ex.ToString()));
            }
            finally
            {
                if (fs != null)
                {
                    // Closing at once releases the probe handle so the caller can open the file
                    // right after.
                    fs.Close();
                }
            }

            return keyVal;
        }

        #endregion Public Method
    }
}
