/*
 * Reads a fixed JSON export from disk, parses it with Newtonsoft.Json, and walks every entry of
 * elements.nodes. It checks each node for a zero-length Line and for one specific id, and binds
 * the match to a local.
 */
using System.IO;
using System.Windows.Forms;

using Gssoft.Gscad.Runtime;

using Application = Gssoft.Gscad.ApplicationServices.Core.Application;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;


namespace Dwg2Ugm.Src.Sample
{
	public class DiffUgm
	{

		[CommandMethod("TestDiff")]
		public static void Diff()
		{
			string mJson_FilePath = $@"C:\Users\Administrator\Desktop\9217be0d-98da-460c-92d9-30fd571ec0d4_origin.json";

			string mJson = File.ReadAllText(mJson_FilePath);


			JObject jsonObj = JObject.Parse(mJson);


			// If either the "elements" or the "nodes" key is absent, the indexer chain yields null
			// and the loop's Count access throws.
			JArray mNodes = (JArray)jsonObj["elements"]["nodes"];

			// 遍历所有结点
			for (int i = 0; i != mNodes.Count; i++)
			{
				{
					// The endpoints are compared as serialized JSON text, so a Line matches only
					// when start and end serialize to identical strings.
					if (mNodes[i]["definition"].ToString() == "Line" && mNodes[i]["start"].ToString() == mNodes[i]["end"].ToString())
					{
						JObject pLine = (JObject)mNodes[i];
					}


					if(mNodes[i]["id"].ToString()== "ebc3c490-22f1-4ab6-b405-51072c4848b2")
					{
						JObject pLine = (JObject)mNodes[i];
					}
				}


			}
		}
	}
}
