/*
 * Plug-in entry point for the CAD host. Initialize loads the fixed and global configuration, hooks
 * assembly resolution, logs, and defers real startup to the host's first Idle event. That idle
 * handler writes the version file and then branches on the configured function type. It either
 * runs an endless MQTT polling loop that feeds queued drawing tasks to ResolverMainGenerator, or
 * runs a one-shot PCTA batch that converts every drawing listed in a parameter JSON and then sends
 * quit. The MQTT path coordinates with the generator only through the static
 * ResolverMainGenerator.mStatus, whose state gates when the next task is dequeued.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Linq;
using System.Threading;


using Dwg2Img = Dwg2Ugm.Src.Img;
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.MQTT;
using Dwg2Ugm.Src.ExplodeDwg2Ugm;
using Dwg2Ugm.Src.Support;

using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.EditorInput;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Runtime;

using Application = Gssoft.Gscad.ApplicationServices.Core.Application;

namespace Dwg2Ugm.Src.WebMain
{
    
    public class CmdProcessor : IExtensionApplication
    {
        /// <summary>
        /// Fixed configuration is set first because the log call below already depends on
        /// GlobalFixedConfig.mAppLog_FilePath.
        /// </summary>
        void IExtensionApplication.Initialize()
        {
            // 0. Core
            // 0.0 Set Fixed Configuration (IsDwg2UgmDll folder);
            GlobalFixedConfig.SetGlobalFixedConfig();

            // 0.1 对不同版本Cad进行容错（具体案例是，2021版Cad无法正常加载System.Buffers.dll）
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(GlobalFixedConfig.CurrentDomain_AssemblyResolve);

            // 0.2 Set Global Config
            GlobalConfig.SetGlobalConfig();

			// Append to log
			UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>
			{
				string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
				string.Format("Thread background: {0}", System.Threading.Thread.CurrentThread.IsBackground == true?"true":"false"),
				">>>>========>>>> Start Application Initialize! <<<<========<<<<"
			});

            // 0.3 将启动操作由Load移到Idle之后
            Application.Idle += new EventHandler(ApplicationIdle_Main);
        }

        #region IExtensionApplication Implementing Terminate method
        void IExtensionApplication.Terminate()
        {
        }
        #endregion

        #region Single Main Action
        /// <summary>
        /// Runs once: it unsubscribes itself before doing any work, so later idle events do not
        /// restart the dispatch.
        /// </summary>
        private void ApplicationIdle_Main(System.Object sender, EventArgs e)
        {
			// Append to log
			UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>
			{				
				string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
				">>>>========>>>> When Application Idle! <<<<========<<<<"
			});

			// Removing with a new delegate works because delegates compare equal when target and
			// method match; without this the switch below would fire on every idle tick.
			Application.Idle -= new EventHandler(ApplicationIdle_Main);

            // 0. Display version information
            AboutVersion();
            

            // 1. Start Program

            switch (GlobalConfig.mRootDll_IsDwg2UgmDll_FuncTypeEnum)
            {
                // StartMQTT loops forever, so in this mode the idle handler never returns.
                case FuncTypeEnum.MQTT:
						// Start MQTT
						StartMQTT();
					break;
                // StartDwg2Ugm_Pcta ends by queuing a quit command, so the session closes after
                // the batch.
                case FuncTypeEnum.PCTA:
						// Start Pcta
						StartDwg2Ugm_Pcta();
					break;
				case FuncTypeEnum.Debug:
						// 0.1 Just a debug used portal
					break;

				// Unlisted enum values start nothing; the plug-in stays loaded but idle.
				default:

                    break;
            }           
        }
        #endregion

        /// <summary>
        /// Writes the version file only when it is missing, so an existing file keeps its old
        /// content even after mSoftwareVerNum changes.
        /// </summary>
        [CommandMethod("UVersion", CommandFlags.Session)]
        public static void AboutVersion()
        {
            // If Ver.num file not exist, output ver.num
            if (File.Exists(GlobalConfig.mSoftwareVerNumTxt_FilePath) == false)
            {
                File.WriteAllText(GlobalConfig.mSoftwareVerNumTxt_FilePath, GlobalConfig.mSoftwareVerNum);
            }
        }

        // Start MQTT
        [CommandMethod("UMQTT", CommandFlags.Session)]
        public static void StartMQTT()
        {
			// Append to log
			UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>
			{
				string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
				string.Format("Thread background: {0}", System.Threading.Thread.CurrentThread.IsBackground == true?"true":"false"),
				">>>>========>>>> Start MQTT Thread! <<<<========<<<<"
			});
			
			// Init Client
			Client.Init_Client();

			// Append to log
			UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>
			{				
				string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
				string.Format("Thread background: {0}", System.Threading.Thread.CurrentThread.IsBackground == true?"true":"false"),
				">>>>========>>>> Middle MQTT Thread! <<<<========<<<<"
			});


			// Alive Main Loop
			while (true)
			{
				//判断消息队列是否为空，若为空，则消息循环 
				if (Client.mDrawingTaskParams.Count == 0)
				{
					// With an empty queue the loop pumps pending window messages and polls again
					// immediately, without sleeping.
					System.Windows.Forms.Application.DoEvents();
				}
				//若消息队列不为空，则通过exe或api处理消息队列中的最新参数文件路径 
				else
				{
					// When the ExplodeDwg2UgmGenerator not first de, reset Status
					if(ResolverMainGenerator.mStatus.mStatEnum == StatEnum.Success || ResolverMainGenerator.mStatus.mStatEnum == StatEnum.Fail)
                    {
						// A Success or Fail status is left over from the previous task; the Idle
						// check below only proceeds once Clear has reset it.
						UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>
						{
							string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
							"This is not first task!"
						});
						// For example, after a task ends with Fail, this pass clears the status so
						// the same pass can take the next queued item.
						ResolverMainGenerator.mStatus.Clear();
					}

					// Running when the ExplodeDwg2UgmGenerator is idle
					if (ResolverMainGenerator.mStatus.mStatEnum == StatEnum.Idle)
					{
						UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>
						{
							string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
							"Current ExplodeDwg2UgmGenerator is idle!"
						});
						// Status to Accepted
						ResolverMainGenerator.mStatus.mStatEnum = StatEnum.ReceivedTaskReq;
						// The status moves off Idle before dequeuing, so this branch cannot
						// re-enter until the current task reaches Success or Fail.
						ResolverMainGenerator.mStatus.mResult = "Current ExplodeDwg2UgmGenerator is preparing to get parameter from DrawingTaskParams Queue!";


						// Reached only when Count was non-zero, so Dequeue has an item to return
						// on this single-consumer path.
						DrawingTaskParam mItem = Client.mDrawingTaskParams.Dequeue();
						// The task's timestamp stored here is the payload of the "finish" publish
						// below. That publish happens only after the synchronous conversion call
						// returns.
						ResolverMainGenerator.mStatus.mDateTime = mItem.mTimeStamp;

						// Real Generator
						ResolverMainGenerator mGenerator = new ResolverMainGenerator();
						//不建议修改最终文件输出路径；解压程序会根据清洗标记选择Root文件夹
						// 1. 右边CP跑生产测试环境【aly】
						mGenerator.ExplodeDwg2UgmSync_Aly(
							mItem.mDwg_AlyPath,
							mItem.mRectUserInput, mItem.mRowId, mItem.mReqOrigin, mItem.mReqSrc, mItem.mDrawingType,
							"ModelSpace_");

						// Publish Finish Msg
						Client.ClientPublish("finish", ResolverMainGenerator.mStatus.mDateTime);

						// After logging, control returns to the top of the loop, where the
						// finished status is cleared before the next item is taken.
						UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>
						{
							string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
							"Current ExplodeDwg2UgmGenerator has finished!"
						});


                    }
				}
			}
		}

        // Pcta
        public static void StartDwg2Ugm_Pcta()
        {
            // The early returns below skip both the end log and the quit command, so in those
            // cases the session stays open.
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>
            {
                string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                ">>>>========>>>> StartDwg2Ugm_Pcta() Start! <<<<========<<<<"
            });

			// 0.0 Check if it is first time to enter
			if (SupportUniversal.IsInvokeByPcta() == false)
				return;
			// 0.1 Fixed format of command (Shell execute as Administrator)
			if (SupportUniversal.IsAdministrator() == false)
			{
				// MessageBox.Show blocks this startup path until the user dismisses the dialog.
				MessageBox.Show("Run Gstar as Administrator.", "Warning");
				return;
			}

            // 1.0 解压模式
            Encap4Pcta.Source.InstallTypeEnum mParamType = Encap4Pcta.Source.InstallTypeEnum.Null;
            // Arch is checked before the common word, so a path containing both is treated as
            // Arch; a path with neither stays Null.
            if (GlobalFixedConfig.mBaseApp_FolderPath != null)
            {
                if (GlobalFixedConfig.mBaseApp_FolderPath.Contains(GlobalFixedConfig.mGstarArch_Word))
                {
                    mParamType = Encap4Pcta.Source.InstallTypeEnum.GstarArch;
                }
                else if (GlobalFixedConfig.mBaseApp_FolderPath.Contains(GlobalFixedConfig.mGstarCAD_Word))
                {
                    mParamType = Encap4Pcta.Source.InstallTypeEnum.GstarCAD;
                }
            }
            // 2.0 参数文件（N个）
            Encap4Pcta.Source.Interface mInterface = new Encap4Pcta.Source.Interface();
            // A null, empty or nonexistent path skips all conversion and leaves nothing to delete,
            // but the end log and quit still run.
            string mJson_FilePath = mInterface.GetParJsonFilePath(mParamType, "cad.exe===>Dwg2Ugm.dll");
            if (mJson_FilePath != null && mJson_FilePath != "" && File.Exists(mJson_FilePath))
            {
                // 统一后参数
                List<DrawingParUnified> mDrawingParUnified_List = SupportPctaPar.ResolvePar(mJson_FilePath);

                // Drawings are converted one after another in list order, each with a fresh
                // generator. The JSON is deleted only after the whole loop completes without an
                // exception.
                for (int i = 0; i < mDrawingParUnified_List.Count; i++)
                {
                    ResolverMainGenerator mGenerator = new ResolverMainGenerator();
                    mGenerator.ExplodeDwg2UgmSync_Pcta(
                     mDrawingParUnified_List[i].mDwg_FilePath, mDrawingParUnified_List[i].mOutput_FolerPath,
                     mDrawingParUnified_List[i].mRectUserInput, mDrawingParUnified_List[i].mRowId, mDrawingParUnified_List[i].mReqSrc, mDrawingParUnified_List[i].mDrawingType,
                     mDrawingParUnified_List[i].mSpaceName);
                }

                // anyway；删除json
                File.Delete(mJson_FilePath);
            }


            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>
            {
                string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                ">>>>========>>>> StartDwg2Ugm_Pcta() End! <<<<========<<<<"
            });


            // execute quit
            string mQuitCmd = $"quit\n";
            // The trailing "\n" acts as Enter. The command is queued on the active document and
            // runs after this method returns; the false arguments leave inactive documents alone
            // and suppress command echo.
            Application.DocumentManager.MdiActiveDocument.SendStringToExecute(mQuitCmd, true, false, false);
            return;
        }

		/// <summary>
		/// Interactive command loop: it reprompts until the exact text "_Quit" is entered. Any
		/// other text, and any non-OK prompt result such as a cancel, just prompts again.
		/// </summary>
		[CommandMethod("ULoop", CommandFlags.Session)]
		public static void Loop()
		{
			Gssoft.Gscad.ApplicationServices.Document mDoc = Gssoft.Gscad.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
			Gssoft.Gscad.EditorInput.Editor ed = mDoc.Editor;

			while (true)
			{
				PromptStringOptions pStrOpts = new PromptStringOptions("Cmd:");
				PromptResult pStrRes = ed.GetString(pStrOpts);

				if (pStrRes.Status == PromptStatus.OK)
				{
					string mUserInput = pStrRes.StringResult;

					if (mUserInput == "_UWindowDwg2Jpg")
					{
						// Only this exact string triggers the window-to-image plot; matching is
						// case-sensitive.
						Dwg2Img.WindowPlot.WindowPlotImgFromDwg();

					}
                    else if (mUserInput == "_Quit")
					{		
                        return;
					}
				}
			}
		}

	}
}
