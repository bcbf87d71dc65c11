/*
 * Timing test command. It builds 10000 lines on one layer and material, groups the same list as
 * both a wall and a main wall, and saves the UGM. It appends start and end timestamps to time.log
 * in the DLL folder.
 */
using System;
using System.IO;
using System.Collections.Generic;

using UgmSdk = Dwg2Ugm.Src.UgmSdk;
using Dwg2Ugm.Src.Comm;

using Gssoft.Gscad.Runtime;

using Application = Gssoft.Gscad.ApplicationServices.Core.Application;


namespace Dwg2Ugm.Src.WebMain
{

	public class TestUgm
	{
		// Log path
		public static string mLog_FilePath = string.Format("{0}\\time.log", GlobalFixedConfig.mRootDll_IsDwg2UgmDll_FolderPath);

		[CommandMethod("TestCSUGM", CommandFlags.Modal)]
		public static void TestCSUGMFunc()
		{
			UgmSdk.UGM mUGMSdk = new UgmSdk.UGM();
			UgmSdk.Layer mLayer = mUGMSdk.AddLayer("a", "a_0", "None");
			UgmSdk.RenderMaterial mMaterial = mUGMSdk.AddMaterial(255, 0, 1, "straight");

			// Equal to the code in function AutoAddFromList()
			List<UgmSdk.UModel> mUgm_LinesList = new List<UgmSdk.UModel>();

			// "hh" is a 12-hour hour with no AM/PM marker, so each timestamp gives the time within
			// a 12-hour half of the day.
			File.AppendAllText(mLog_FilePath, string.Format("Start:{0}\n", DateTime.Now.ToString("yyyyMMdd-hhmmss-ffff")));

			for (int i = 0; i != 10000; i++)
			{
				// For i=0 the line runs from (0,1,0) to (2,0,0); for i=1 it runs from (0,11,0) to
				// (12,0,0).
				UgmSdk.Line mLine = mUGMSdk.AddLine(mLayer, mMaterial, new double[] { 0, 10 * i + 1, 0 }, new double[] { 10 * i + 2, 0, 0 });
				mUgm_LinesList.Add(mLine);
			}
			// The same list instance is passed to both AddWall and AddMainWall.
			UgmSdk.Wall mWall = mUGMSdk.AddWall(mUgm_LinesList);
			UgmSdk.MainWall mMainWall = mUGMSdk.AddMainWall(mUgm_LinesList);

			
			mUGMSdk.SaveUgm();
			File.AppendAllText(mLog_FilePath, string.Format("End:{0}\n", DateTime.Now.ToString("yyyyMMdd-hhmmss-ffff")));
		}
	}
}
