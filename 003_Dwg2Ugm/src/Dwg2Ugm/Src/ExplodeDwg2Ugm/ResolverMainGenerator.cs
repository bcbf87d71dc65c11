/*
 * Turns a DWG drawing into graph JSON, and for a user-picked region also an axis-grid JSON, then
 * passes the files on. They are either uploaded with a MingDao.Update_Encap call or copied into a
 * local folder. Three entry points share one pipeline: the UWindowDwg2Ugm command and
 * ExplodeDwg2UgmSync_Aly parse and then call TransAsync, while ExplodeDwg2UgmSync_Pcta parses and
 * then calls CopyJson2Pcta. Each entry point first builds output paths with GetOutputsFilePath,
 * then ExplodeDwg2UgmSync_Open opens the file and runs ExplodeDwg2UgmSync_Local, which walks the
 * drawing through ResolverMainDraw and saves the JSON. Progress and errors go through the static
 * mStatus, which each step rewrites and HeartBeat polls, and most steps append to one shared log
 * file.
 */
using System;
using System.Collections.Generic;
using System.Linq; // 需要引用命名空间
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.ApplicationServices;
using Gssoft.Gscad.Runtime;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.EditorInput;
using System.IO;
using RestSharp;
using System.Threading.Tasks;
using System.Threading;
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.Support;
using Dwg2Ugm.Src.Trans;
using Newtonsoft.Json;
using system = System;
using System.Windows.Forms;


[assembly: CommandClass(typeof(Dwg2Ugm.Src.ExplodeDwg2Ugm.ResolverMainGenerator))]

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Instances hold no fields of their own. All shared state lives in the static mStatus, so
    /// separate instances and the static command read and overwrite the same status.
    /// </summary>
    public class ResolverMainGenerator
    {
        /// <summary>
        /// The command takes every input from the command line in a fixed order: the file path, up
        /// to two region corners, then five strings. If any of the six strings is not answered with
        /// OK, the prompts still run to the end but nothing is parsed.
        /// </summary>
        [CommandMethod("UWindowDwg2Ugm", CommandFlags.Session)]
        public static void ExplodeDwg2UgmAsyncEditor()
        {
            // get base parameter
            Editor ed = Gssoft.Gscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor;

            // get full parameter
            PromptStringOptions pso_dwg_FilePath = new PromptStringOptions("DwgFilePath:");
            PromptPointOptions ppr_ROI_point_first = new PromptPointOptions("First:");
            PromptPointOptions ppr_ROI_point_second = new PromptPointOptions("Second:");
            PromptStringOptions pso_rowId = new PromptStringOptions("RowId:");
            PromptStringOptions pso_reqOrigin = new PromptStringOptions("ReqOrigin:");
            PromptStringOptions pso_reqSrc = new PromptStringOptions("ReqSrc:");
            PromptStringOptions pso_drawingType = new PromptStringOptions("DrawingType:");
            PromptStringOptions pso_spaceName = new PromptStringOptions("SpaceName:");
            PromptResult psr_dwg_FilePath = null;
            PromptPointResult pprr_rectROI_pointStart = null;
            PromptPointResult pprr_rectROI_pointEnd = null;
            PromptResult psr_rowId = null;
            PromptResult psr_reqOrigin = null;
            PromptResult psr_reqSrc = null;
            PromptResult psr_drawingType = null;
            PromptResult psr_spaceName = null;
            string dwg_FilePath = null;
            Point3d rectROI_pointStart = Point3d.Origin;
            Point3d rectROI_pointEnd = Point3d.Origin;
            List<Point3d> rectROI = null;
            string rowId = null;
            string reqOrigin = null;
            string reqSrc = null;
            string drawingType = null;
            string spaceName = null;
            // AllowNone lets the user press Enter at either corner prompt. rectROI then stays null
            // and is passed on as "no region".
            ppr_ROI_point_first.AllowNone = true;
            ppr_ROI_point_second.AllowNone = true;

            psr_dwg_FilePath = ed.GetString(pso_dwg_FilePath);
            if (psr_dwg_FilePath != null && psr_dwg_FilePath.Status == PromptStatus.OK)
            {
                dwg_FilePath = psr_dwg_FilePath.StringResult;
                // A doubled backslash is collapsed, so C:\\a\\b.dwg becomes C:\a\b.dwg. This runs
                // only when the path prompt succeeded.
                if (psr_dwg_FilePath.StringResult.Contains(@"\\"))
                {
                    dwg_FilePath = psr_dwg_FilePath.StringResult.Replace(@"\\", @"\");
                }
            }
            pprr_rectROI_pointStart = ed.GetPoint(ppr_ROI_point_first);
            if (pprr_rectROI_pointStart != null && pprr_rectROI_pointStart.Status == PromptStatus.OK)
            {
                rectROI_pointStart = pprr_rectROI_pointStart.Value;
                // The second corner is asked for only after the first succeeded. If the second
                // fails, rectROI stays null even though a first point was picked.
                pprr_rectROI_pointEnd = ed.GetPoint(ppr_ROI_point_second);
                if (pprr_rectROI_pointEnd != null && pprr_rectROI_pointEnd.Status == PromptStatus.OK)
                {
                    rectROI_pointEnd = pprr_rectROI_pointEnd.Value;
                    rectROI = new List<Point3d>() { rectROI_pointStart, rectROI_pointEnd };
                }
            }
            psr_rowId = ed.GetString(pso_rowId);
            if (psr_rowId != null && psr_rowId.Status == PromptStatus.OK)
            {
                rowId = psr_rowId.StringResult;
            }
            psr_reqOrigin = ed.GetString(pso_reqOrigin);
            if (psr_reqOrigin != null && psr_reqOrigin.Status == PromptStatus.OK)
            {
                reqOrigin = psr_reqOrigin.StringResult;
            }
            psr_reqSrc = ed.GetString(pso_reqSrc);
            if (psr_reqSrc != null && psr_reqSrc.Status == PromptStatus.OK)
            {
                reqSrc = psr_reqSrc.StringResult;
            }
            psr_drawingType = ed.GetString(pso_drawingType);
            if (psr_drawingType != null && psr_drawingType.Status == PromptStatus.OK)
            {
                drawingType = psr_drawingType.StringResult;
            }
            psr_spaceName = ed.GetString(pso_spaceName);
            if (psr_spaceName != null && psr_spaceName.Status == PromptStatus.OK)
            {
                spaceName = psr_spaceName.StringResult;
            }

            // All six strings are required; the region is not.
            if (dwg_FilePath != null && rowId != null && reqOrigin != null && reqSrc != null && drawingType != null && spaceName != null)
            {
                // GetLdRuFromPoly gets the two picked corners, or null when none were given. Its
                // result, not the raw picks, names the outputs and goes to the parser, and whether
                // it is null becomes the isROI flag sent to TransAsync.
                List<Point3d> rectROI_LdRu = SupportGeoSpace.GetLdRuFromPoly(rectROI);
                // Output names come from the file name only. GetOutputsFilePath reads the document
                // active at this moment, which is still the one the command started in, because
                // dwg_FilePath is opened later by ExplodeDwg2UgmSync_Open.
                OutputsFilePath outputs = GetOutputsFilePath(system.IO.Path.GetFileName(dwg_FilePath), rectROI_LdRu);
                // mFlag is false when GetOutputsFilePath could not build the paths. mStatus then
                // already holds the failure, and nothing is parsed or uploaded.
                if (outputs.mFlag)
                {
                    // The parser fills isTangent through ref, and the value is then passed to
                    // TransAsync.
                    bool isTangent = false;
                    ResolverMainGenerator generator = new ResolverMainGenerator();
                    // An instance is created because ExplodeDwg2UgmSync_Open and TransAsync are
                    // instance methods. All status still goes through the static mStatus.
                    generator.ExplodeDwg2UgmSync_Open(dwg_FilePath, rectROI_LdRu, outputs, reqSrc, drawingType, spaceName, ref isTangent);

                    // 结果产出
                    string rawGraphJson_FilePath = outputs.mRawGraphJson_FilePath;
                    string axisGridJson_FilePath = outputs.mAxisGridJson_FilePath;
                    // 上传服务处理
                    var taskResult = generator.TransAsync(rowId, reqOrigin, reqSrc, drawingType, rawGraphJson_FilePath, axisGridJson_FilePath, rectROI_LdRu != null, isTangent);
                    // Wait blocks the command until the upload and notification finish. TransAsync
                    // resumes off the calling context after its first await, so this blocking wait
                    // does not hold up the rest of that method.
                    taskResult.Wait();
                }
            }
        }
        /// <summary>
        /// Process-wide progress record. Every method here writes mStatEnum and mResult,
        /// ExplodeDwg2UgmSync_Aly acts only when it reads ReceivedTaskReq, and HeartBeat polls it
        /// until Success or Fail. Because it is static, a second task started before the first ends
        /// overwrites the same fields.
        /// </summary>
        public static Status mStatus = new Status();
        /// <summary>
        /// Handles a task whose drawing sits at a remote path. It downloads the file into the data
        /// folder, parses it, uploads the results and returns mStatus.mResult. Work starts only
        /// when mStatus already reads ReceivedTaskReq; in any other state the method just logs and
        /// returns the current message unchanged.
        /// </summary>
        public string ExplodeDwg2UgmSync_Aly(string dwg_AlyPath, List<Point3d> rectUserInput, string rowId, string reqOrigin, string reqSrc, string drawingType, string spaceName)
        {
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>() {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $">>>>========>>>> ExplodeDwg2UgmSync_Aly Start! <<<<========<<<<",
                    $"StatusEnum: {mStatus.mStatEnum.ToString()}",
                    $"StatusResult: {mStatus.mResult}",
                    $"Handle task: ", $"        dwg_AlyPath: {dwg_AlyPath}",
                    $"        rectUserInput: {SupportGeoSpace.ConvertRect2Str(rectUserInput)}",
                    $"        rowId: {rowId}",
                    $"        reqOrigin: {reqOrigin}",
                    $"        reqSrc: {reqSrc}",
                    $"        drawingType: {drawingType}",
                    $"        spaceName: {spaceName}",
            });
            if (mStatus.mStatEnum == StatEnum.ReceivedTaskReq)
            {
                // 进行任务操作
                if (dwg_AlyPath != null && dwg_AlyPath != "" && dwg_AlyPath.Contains(@"/"))
                {
                    // Only the last segment after '/' is kept: a/b/plan.dwg is saved as plan.dwg
                    // in the data folder. Same-named files from different remote folders therefore
                    // share one local path.
                    var tempNameArray = dwg_AlyPath.Split('/');
                    string tempPath_dwgFile = system.IO.Path.Combine(GlobalFixedConfig.mDwg2UgmData_FolderPath, tempNameArray[tempNameArray.Length - 1]);
                    // IsInsideFolder runs first and short-circuits the download. A last segment
                    // such as .. resolves to the data folder's parent, fails the check, and no
                    // download happens.
                    var boolResult = IsInsideFolder(GlobalFixedConfig.mDwg2UgmData_FolderPath, tempPath_dwgFile)
                        && TryEncapsulation.TryDownloadFromAly(dwg_AlyPath, tempPath_dwgFile);
                    if (boolResult)
                    {
                        UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                            new List<string>() { $"ThreadId: {Thread.CurrentThread.ManagedThreadId}", $"Prepare to create a Task!" });
                        List<Point3d> rectROI_LdRu = SupportGeoSpace.GetLdRuFromPoly(rectUserInput);
                        OutputsFilePath outputs = GetOutputsFilePath(system.IO.Path.GetFileName(tempPath_dwgFile), rectROI_LdRu);
                        if (outputs.mFlag)
                        {
                            bool isTangent = false;
                            ExplodeDwg2UgmSync_Open(tempPath_dwgFile, rectROI_LdRu, outputs, reqSrc, drawingType, spaceName, ref isTangent);

                            // 结果产出
                            string rawGraphJson_FilePath = outputs.mRawGraphJson_FilePath;
                            string axisGridJson_FilePath = outputs.mAxisGridJson_FilePath;
                            // 上传到阿里云
                            var taskResult = TransAsync(rowId, reqOrigin, reqSrc, drawingType, rawGraphJson_FilePath, axisGridJson_FilePath, rectROI_LdRu != null, isTangent);
                            taskResult.Wait();
                        }
                    }
                    else
                    {
                        // A rejected local path and a failed download both end here with the same
                        // download-failure message.
                        mStatus.mStatEnum = StatEnum.Fail;
                        mStatus.mResult = $"Fail:{dwg_AlyPath} download from Aliyun fail\n";
                    }
                }
                else
                {
                    // Reached for a null path, an empty path, or a path with no '/', such as a
                    // bare file name.
                    mStatus.mStatEnum = StatEnum.Fail;
                    mStatus.mResult = $"Fail:{dwg_AlyPath} dwg_AlyPath is invalid\n";
                }
            }
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>() {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $"StatusEnum: {mStatus.mStatEnum.ToString()}",
                    $"StatusResult: {mStatus.mResult}",
                    $">>>>========>>>> ExplodeDwg2UgmSync_Aly Complete! <<<<========<<<<"});
            // On the success path this is the message TransAsync left: Success followed by the
            // remote graph path.
            return mStatus.mResult;
        }
        /// <summary>
        /// Handles a local file. It parses the file and copies the JSON into a folder chosen from
        /// output_FolderPath, with no upload. Unlike ExplodeDwg2UgmSync_Aly it runs whatever
        /// mStatus holds on entry. dwg_FilePath and output_FolderPath must be non-null because
        /// Replace is called on both.
        /// </summary>
        public string ExplodeDwg2UgmSync_Pcta(string dwg_FilePath, string output_FolderPath, List<Point3d> rectUserInput, string rowId, string reqSrc, string drawingType, string spaceName)
        {
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>() {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $">>>>========>>>> ExplodeDwg2UgmSync_Pcta Start! <<<<========<<<<",
                    $"StatusEnum: {mStatus.mStatEnum.ToString()}",
                    $"StatusResult: {mStatus.mResult}",
                    $"Handle task: ", $"        dwg_FilePath: {dwg_FilePath}",
                    $"        output_FolderPath: {output_FolderPath}",
                    $"        rectUserInput: {SupportGeoSpace.ConvertRect2Str(rectUserInput)}",
                    $"        rowId: {rowId}",
                    $"        reqSrc: {reqSrc}",
                    $"        drawingType: {drawingType}",
                    $"        spaceName: {spaceName}",
            });
            // Doubled backslashes are collapsed in both paths, as in the editor command, before
            // any path is built from them.
            dwg_FilePath = dwg_FilePath.Replace(@"\\", @"\");
            output_FolderPath = output_FolderPath.Replace(@"\\", @"\");
            List<Point3d> rectROI_LdRu = SupportGeoSpace.GetLdRuFromPoly(rectUserInput);
            // As in the command, this runs before the drawing is opened, so the extents used when
            // there is no region come from the document active now.
            OutputsFilePath outputs = GetOutputsFilePath(system.IO.Path.GetFileName(dwg_FilePath), rectROI_LdRu);
            if (outputs.mFlag)
            {
                bool isTangent = false;
                ExplodeDwg2UgmSync_Open(dwg_FilePath, rectROI_LdRu, outputs, reqSrc, drawingType, spaceName, ref isTangent);

                // 结果产出
                string rawGraphJson_FilePath = outputs.mRawGraphJson_FilePath;
                string axisGridJson_FilePath = outputs.mAxisGridJson_FilePath;
                string tarRawGraphJson_FilePath = null;
                string tarAxisGridJson_FilePath = null;
                // With an empty folder, the raw graph is copied next to the DWG under the bare
                // copy suffix as its name, and the axis grid is not copied.
                if (output_FolderPath == "")
                {
                    tarRawGraphJson_FilePath = system.IO.Path.Combine(system.IO.Path.GetDirectoryName(dwg_FilePath), GlobalConfig.mRawGraphJson4Copy_FileNameSuffix);
                    tarAxisGridJson_FilePath = null;
                }
                else
                {
                    // A folder ending in tasks gets a per-row subfolder: rowId 42 gives tasks\42\
                    // holding 42 plus each transfer suffix. Any other non-empty folder leaves both
                    // targets null, so CopyJson2Pcta copies nothing.
                    if (output_FolderPath.EndsWith(@"tasks"))
                    {
                        // AU系统
                        string tempFolderPath = system.IO.Path.Combine(output_FolderPath, rowId);
                        string tempFileName4RawGraph = $"{rowId}{GlobalConfig.mRawGraphJson4Trans_FileNameSuffix}";
                        string tempFileName4AxisGrid = $"{rowId}{GlobalConfig.mAxisGridJson4Trans_FileNameSuffix}";
                        string tempRawGraph_FilePath = system.IO.Path.Combine(tempFolderPath, tempFileName4RawGraph);
                        string tempAxisGrid_FilePath = system.IO.Path.Combine(tempFolderPath, tempFileName4AxisGrid);
                        // rowId becomes both a folder name and part of the file names, so both
                        // paths are checked to stay under output_FolderPath. A rowId of ..\x fails
                        // this check.
                        if (IsInsideFolder(output_FolderPath, tempRawGraph_FilePath) && IsInsideFolder(output_FolderPath, tempAxisGrid_FilePath))
                        {
                            // The per-row folder is created only when missing, so an existing
                            // folder and its files are kept.
                            if (!Directory.Exists(tempFolderPath))
                            {
                                Directory.CreateDirectory(tempFolderPath);
                            }
                            tarRawGraphJson_FilePath = tempRawGraph_FilePath;
                            tarAxisGridJson_FilePath = tempAxisGrid_FilePath;
                        }
                        else
                        {
                            // On this failure both targets stay null. The copy below then does
                            // nothing, and the method returns this message.
                            mStatus.mStatEnum = StatEnum.Fail;
                            mStatus.mResult = $"Fail:{rowId} rowId is invalid\n";
                        }
                    }
                }
                // The copy runs even after a parse failure. CopyJson2Pcta skips any source file
                // that was not produced.
                CopyJson2Pcta(rawGraphJson_FilePath, tarRawGraphJson_FilePath, axisGridJson_FilePath, tarAxisGridJson_FilePath);
            }
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>() {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $"StatusEnum: {mStatus.mStatEnum.ToString()}",
                    $"StatusResult: {mStatus.mResult}",
                    $">>>>========>>>> ExplodeDwg2UgmSync_Pcta Complete! <<<<========<<<<"});
            return mStatus.mResult;
        }
        
        /// <summary>
        /// Sets the substitute font, schedules all open documents to be closed at the next idle,
        /// opens the drawing and parses it as the active document. isTangent is written only when
        /// the file exists and parsing gets as far as building ResolverMainDraw.
        /// </summary>
        private string ExplodeDwg2UgmSync_Open(string dwg_FilePath, List<Point3d> rectROI, OutputsFilePath outputs, string reqSrc, string drawingType, string spaceName, ref bool isTangent)
        {
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>() {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $">>>>========>>>> ExplodeDwg2UgmSync_Open Start! <<<<========<<<<",
                    $"StatusEnum: {mStatus.mStatEnum.ToString()}",
                    $"StatusResult: {mStatus.mResult}",
            });
            // 第一步.设置替换字体
            object tempSysVar_FONTALT = Gssoft.Gscad.ApplicationServices.Application.GetSystemVariable("FONTALT");
            // FONTALT is written only when it differs from simplex.shx, so text whose font cannot
            // be found falls back to that font during parsing.
            if (tempSysVar_FONTALT as string != "simplex.shx")
            {
                Gssoft.Gscad.ApplicationServices.Application.SetSystemVariable("FONTALT", "simplex.shx");
            }
            // 第二步：关闭文档
            Gssoft.Gscad.ApplicationServices.Application.Idle += new EventHandler(ApplicationIdle_CloseDoc);

            // 第三步：文档方式打开
            if (File.Exists(dwg_FilePath))
            {
                // 打开文档
                DocumentCollection doccs = Gssoft.Gscad.ApplicationServices.Application.DocumentManager;
                // AppContextOpenDocument makes the opened file the active document, which
                // ExplodeDwg2UgmSync_Local then reads through MdiActiveDocument. The Idle handler
                // added before this call closes documents the next time the application is idle.
                doccs.AppContextOpenDocument(dwg_FilePath);

                // 执行指令
                ExplodeDwg2UgmSync_Local(dwg_FilePath, rectROI, outputs, reqSrc, drawingType, spaceName, ref isTangent);
            }
            else
            {
                // 文档不存在：移除旧的输出，避免后续步骤使用上一次的结果
                mStatus.mStatEnum = StatEnum.Fail;
                // The status becomes Fail, and both earlier outputs are removed when no other
                // process holds them. A caller checking for the files then finds nothing from an
                // older run.
                mStatus.mResult = $"Fail: {dwg_FilePath} not exist\n";
                foreach (string oldOutput_FilePath in new[] { outputs.mRawGraphJson_FilePath, outputs.mAxisGridJson_FilePath })
                {
                    if (oldOutput_FilePath != null && File.Exists(oldOutput_FilePath) && !SupportFile.IsFileUsing(oldOutput_FilePath))
                    {
                        File.Delete(oldOutput_FilePath);
                    }
                }
            }
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>() {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $"StatusEnum: {mStatus.mStatEnum.ToString()}",
                    $"StatusResult: {mStatus.mResult}",
                    $">>>>========>>>> ExplodeDwg2UgmSync_Open Complete! <<<<========<<<<"});
            return mStatus.mResult;
        }
        /// <summary>
        /// One-shot Idle handler. It unsubscribes itself first, so one registration runs it once,
        /// then closes every open document that has a name without saving.
        /// </summary>
        private void ApplicationIdle_CloseDoc(object sender, system.EventArgs e)
        {
            // A new delegate for the same target and method compares equal to the one added, so
            // this removes the earlier subscription.
            Gssoft.Gscad.ApplicationServices.Application.Idle -= new EventHandler(ApplicationIdle_CloseDoc);
            DocumentCollection doccs = Gssoft.Gscad.ApplicationServices.Application.DocumentManager;
            foreach(Document doc in doccs)
            {
                if(doc != null && doc.Name != null)
                {
                    string tempFileName = Path.GetFileName(doc.Name);
                    if(tempFileName != null)
                    {
                        // CloseAndDiscard drops unsaved changes, so nothing done to the drawing
                        // during parsing reaches the file on disk.
                        doc.CloseAndDiscard();
                    }
                }
            }
        }
        /// <summary>
        /// 解析当前文档并生成 graph.json【可带ROI】
        /// </summary>
        private string ExplodeDwg2UgmSync_Local(string dwg_FilePath, List<Point3d> rectROI, OutputsFilePath outputs, string reqSrc, string drawingType, string spaceName, ref bool isTangent)
        {
            // 获取数据库
            string tempFileName = Path.GetFileName(dwg_FilePath);

            // 更新状态
            mStatus.mDwg_FilePath = tempFileName;
            // The status becomes Initializing with the bare file name before any work. Readers of
            // mStatus see the new task even if a later step fails.
            mStatus.mStatEnum = StatEnum.Initializing;
            mStatus.mResult = "Initializing ExplodeDwg2UgmDraw to generate graph.json ......";

            // 日志记录
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>() {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $">>>>========>>>> ExplodeDwg2UgmSync_Local Start! <<<<========<<<<",
                    $"StatusEnum: {mStatus.mStatEnum.ToString()}",
                    $"StatusResult: {mStatus.mResult}",
            });

            // 获取数据库
            Database db = null;
            try
            {
                DocumentCollection doccs = Gssoft.Gscad.ApplicationServices.Application.DocumentManager;
                // This is the document just opened by ExplodeDwg2UgmSync_Open. If there is no
                // active document, the access throws and the method returns Fail.
                db = doccs.MdiActiveDocument.Database;
            }
            catch (System.Exception ex)
            {
                mStatus.mStatEnum = StatEnum.Fail;
                mStatus.mResult = $"Fail: Read .dwg failed\nStackTrace{ex.StackTrace}:\nMessage:{ex.Message}\n";
                return mStatus.mResult;
            }

            // These paths come from GetOutputsFilePath. The axis grid path is null without a
            // region, and the statistics log path is null with one.
            string fileNamePrefix = outputs.mComplete_FileNamePrefix;
            string ugmOutput_FilePath_Json = outputs.mRawGraphJson_FilePath;
            string axisGridOutput_FilePath_Json = outputs.mAxisGridJson_FilePath;
            string statistic_FilePath_Log = outputs.mStatisticLog_FilePath;

            // Old outputs are deleted before parsing, so after a run a file exists only if this
            // run wrote it. A file held by another process stops the run with Fail instead.
            if (ugmOutput_FilePath_Json != null && File.Exists(ugmOutput_FilePath_Json))
            {
                // 确理文件没有被读占用，并且删除，保持输出的json文件是最新生成的
                if (SupportFile.IsFileUsing(ugmOutput_FilePath_Json))
                {
                    // 说明被占用
                    mStatus.mStatEnum = StatEnum.Fail;
                    mStatus.mResult = $"Fail outer: {ugmOutput_FilePath_Json} is occupied by other process\n";
                    return mStatus.mResult;
                }
                else
                {
                    // 没有被占用，删除
                    File.Delete(ugmOutput_FilePath_Json);
                }
            }
            // Same cleanup for the axis grid file. It is skipped when there is no region, because
            // the path is then null.
            if (axisGridOutput_FilePath_Json != null && File.Exists(axisGridOutput_FilePath_Json))
            {
                // 确理文件没有被读占用，并且删除，保持输出的json文件是最新生成的
                if (SupportFile.IsFileUsing(axisGridOutput_FilePath_Json))
                {
                    // 说明被占用
                    mStatus.mStatEnum = StatEnum.Fail;
                    mStatus.mResult = $"Fail outer: {axisGridOutput_FilePath_Json} is occupied by other process\n";
                    return mStatus.mResult;
                }
                else
                {
                    // 没有被占用，删除
                    File.Delete(axisGridOutput_FilePath_Json);
                }
            }
            // The parser is built before the transaction. reqSrc equal to DeepenDesign sets its
            // boolean argument, and mIsTangent is read right after construction and handed back to
            // the caller.
            ResolverMainDraw resolverMainDraw = new ResolverMainDraw(db, rectROI, reqSrc == "DeepenDesign", drawingType, spaceName);
            isTangent = resolverMainDraw.FilterComm.mIsTangent;
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>() {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $"isROI: {(rectROI == null ? "False" : "True")}",
                    $"isTangent: {resolverMainDraw.FilterComm.mIsTangent}",
            });
            // Any exception in the walk, the axis and compass steps or the save ends with Fail and
            // the exception text in mResult. end.txt is then not written.
            try
            {
                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    BlockTable bt = tr.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord msDoc = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead) as BlockTableRecord;
                    // Layer 0 is opened for write, turned on and thawed for the walk. The
                    // transaction is aborted at the end, so these changes are never committed to
                    // the drawing.
                    LayerTableRecord ltrLayerZero = tr.GetObject(db.LayerZero, OpenMode.ForWrite) as LayerTableRecord;
                    if (ltrLayerZero.IsOff == true)
                    {
                        ltrLayerZero.IsOff = false;
                    }
                    if (ltrLayerZero.IsFrozen == true)
                    {
                        ltrLayerZero.IsFrozen = false;
                    }
                    // The schedule is seeded from model space before any drawing. HeartBeat later
                    // reads it as mCurSch_Count over mAllSch.
                    resolverMainDraw.Schedule.InitSch(msDoc);
                    // 进行写入 start.txt
                    if (rectROI == null)
                    {
                        // start.txt is written only for full-drawing runs, because
                        // statistic_FilePath_Log is null when a region is given.
                        resolverMainDraw.FilterComm.mStatistic.WriteStart2Log(statistic_FilePath_Log);
                    }

                    // 进行遍历实现
                    mStatus.mStatEnum = StatEnum.Resolving;
                    // HeartBeat writes progress lines only while the status is Resolving.
                    mStatus.mResult = $"Finished to statistic all entities, and ExplodeDwg2UgmDraw is resolving ......";
                    // The alignment matrix is computed once and used both to update the
                    // paper-space state and as the model transform.
                    Matrix3d matAlign = SupportUniversal.AlignCoorSys(db);
                    // Space stages move one way. Ps_Vp draws the paper-space block and moves to
                    // Ps_Ps; Ps_Ps draws it again and moves to Ps_Ms; Ps_Ms updates with matAlign
                    // and then model space is drawn. A drawing at Standard goes straight to model
                    // space.
                    if (resolverMainDraw.Ps.mSpaceStage == SpaceStage.Ps_Vp)
                    {
                        (resolverMainDraw.Geometry as ResolverMainGeometry).CurHandle = resolverMainDraw.Ps.mPsBtr.Handle.ToString();
                        resolverMainDraw.Geometry.Draw(resolverMainDraw.Ps.mPsBtr);
                        resolverMainDraw.Ps.mSpaceStage = SpaceStage.Ps_Ps;
                    }
                    // The viewport check sits between the two paper-space passes. With a region it
                    // fails on two or more viewports, as the message states. Returning here leaves
                    // the using block, and disposing an uncommitted transaction discards it.
                    if (!resolverMainDraw.Ps.IsVpValid(rectROI != null))
                    {
                        UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                            new List<string>() {
                                $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                                $"Fail: (rectROI != null) and (Viewports.Count >= 2)",
                        });
                        mStatus.mStatEnum = StatEnum.Fail;
                        mStatus.mResult = $"Fail: (rectROI != null) and (Viewports.Count >= 2)\n";
                        return mStatus.mResult;
                    }
                    if (resolverMainDraw.Ps.mSpaceStage == SpaceStage.Ps_Ps)
                    {
                        (resolverMainDraw.Geometry as ResolverMainGeometry).CurHandle = resolverMainDraw.Ps.mPsBtr.Handle.ToString();
                        resolverMainDraw.Geometry.Draw(resolverMainDraw.Ps.mPsBtr);
                        resolverMainDraw.Ps.mSpaceStage = SpaceStage.Ps_Ms;
                    }
                    if (resolverMainDraw.Ps.mSpaceStage == SpaceStage.Ps_Ms)
                    {
                        resolverMainDraw.Ps.UpdateMat(matAlign);
                    }
                    // CurHandle tags the output with the handle of the block being drawn. Model
                    // space is drawn under the pushed alignment transform.
                    if (resolverMainDraw.Ps.mSpaceStage == SpaceStage.Standard || resolverMainDraw.Ps.mSpaceStage == SpaceStage.Ps_Ms)
                    {
                        resolverMainDraw.Geometry.PushModelTransform(matAlign);
                        (resolverMainDraw.Geometry as ResolverMainGeometry).CurHandle = msDoc.Handle.ToString();
                        resolverMainDraw.Geometry.Draw(msDoc);
                    }
                    // PopModelTransform runs for every stage, after whichever Draw calls applied.
                    resolverMainDraw.Geometry.PopModelTransform();

                    // Abort rolls back the layer 0 edits; nothing opened in this transaction is
                    // committed.
                    tr.Abort();
                }
                // Axis, compass and recognition steps run after the transaction on what the Draw
                // passes collected, each with rectROI != null as the region flag. The axis grid
                // JSON is written here, and its path is null without a region.
                resolverMainDraw.AxisGrid.ResolveAllAxes4UgmEncap(rectROI != null);
                resolverMainDraw.AxisGrid.ResolveIntersections4Json_FromModelSpace_Scatter(rectROI != null, axisGridOutput_FilePath_Json);
                resolverMainDraw.CompassCollec.ResolveAllComps_FromModelSpace_Scatter(rectROI != null);


                // Step All.根据解析结果，进行自动识别写入到ugm文件的任务
                var autoRecogDrawingInfo = resolverMainDraw.AutoRecogDrawing.AutoRecog4Encap(rectROI != null, resolverMainDraw.FilterComm.mIsTangent, resolverMainDraw.Serializer);
                // Axes are added with a zero offset, then compasses, then merged solids. SaveUGM
                // then writes everything collected to the raw graph path.
                resolverMainDraw.Adder.AddValid2Ugm_Axes(new Vector3d(0, 0, 0));
                resolverMainDraw.Adder.AddValid2Ugm_Compass();
                resolverMainDraw.Adder.AddValid2Ugm_SolidMerged();
                resolverMainDraw.Serializer.SaveUGM(ugmOutput_FilePath_Json);
                UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                    new List<string>() {
                        $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                        $"Generate success: graph.json",
                });
            }
            catch (System.Exception ex)
            {
                mStatus.mStatEnum = StatEnum.Fail;
                mStatus.mResult = $"Fail: Exception when generate ugm.json\nStackTrace{ex.StackTrace}:\nMessage:{ex.Message}\n";
                return mStatus.mResult;
            }
            // 进行写入 end.txt
            if (statistic_FilePath_Log != null)
            {
                // end.txt is written only when the log path exists, that is, for a full-drawing
                // run that raised no exception.
                resolverMainDraw.FilterComm.mStatistic.WriteEnd2Log(statistic_FilePath_Log);
            }
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>() {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $"StatusEnum: {mStatus.mStatEnum.ToString()}",
                    $"StatusResult: {mStatus.mResult}",
                    $">>>>========>>>> ExplodeDwg2UgmSync_Local Complete! <<<<========<<<<"});
            // On success the status is still Resolving. Success is set only by TransAsync, so the
            // Pcta path returns the Resolving message.
            return mStatus.mResult;
        }
        /// <summary>
        /// Builds the output paths from the DWG file name and a region stamp. If the active
        /// database or its extents cannot be read, it returns the default OutputsFilePath, whose
        /// mFlag is false, and sets mStatus to Fail.
        /// </summary>
        private static OutputsFilePath GetOutputsFilePath(string dwg_FileName, List<Point3d> rectROI)
        {
            OutputsFilePath outputs = new OutputsFilePath();

            // Step 1&2 获取数据库
            Database db = null;
            try
            {
                DocumentCollection doccs = Gssoft.Gscad.ApplicationServices.Application.DocumentManager;
                db = doccs.MdiActiveDocument.Database;
            }
            catch (System.Exception ex)
            {
                mStatus.mStatEnum = StatEnum.Fail;
                mStatus.mResult = $"Fail: Read .dwg failed\nStackTrace:{ex.StackTrace}\nMessage:{ex.Message}\n";
                return outputs;
            }

            // 组成后续公用的前缀
            string dwg_FileNamePrefix = dwg_FileName.Substring(0, dwg_FileName.LastIndexOf("."));
            // The prefix computed just above drops everything from the last dot on, so plan.v2.dwg
            // gives plan.v2. A name with no dot makes LastIndexOf return -1 and Substring throw,
            // and this method does not catch that.
            string complete_FileNamePrefix = "";
            if (rectROI != null)
            {
                complete_FileNamePrefix = $"{dwg_FileNamePrefix}_{SupportUniversal.GetTsROIStr(rectROI)}";
            }
            else
            {
                try
                {
                    // Without a region, the stamp is made from Extmin and Extmax of the database
                    // read above, that is, the document active when this method runs.
                    complete_FileNamePrefix = $"{dwg_FileNamePrefix}_{SupportUniversal.GetTsROIStr(new List<Point3d>() { db.Extmin, db.Extmax })}";
                }
                catch (System.Exception)
                {
                    mStatus.mStatEnum = StatEnum.Fail;
                    mStatus.mResult = $"Fail: Database.Extmin or Extmax is null\n";
                    return outputs;
                }
            }
            // 确定输出路径
            // 输出RawGraphFile
            string rawGraphJson_FilePath = system.IO.Path.Combine(GlobalFixedConfig.mDwg2UgmData_FolderPath, $"{complete_FileNamePrefix}_{GlobalConfig.mRawGraphJson4Copy_FileNameSuffix}");
            // 输出AxisGridFile
            string axisGridJson_FilePath = null;
            // A region run gets an axis grid path and no statistics log; a full-drawing run gets
            // the reverse. Later steps rely on these nulls to skip axis-grid cleanup, upload and
            // copy, and to skip start.txt and end.txt.
            string statistic_FilePath_Log = null;
            if (rectROI != null)
            {
                axisGridJson_FilePath = system.IO.Path.Combine(GlobalFixedConfig.mDwg2UgmData_FolderPath, $"{complete_FileNamePrefix}_{GlobalConfig.mAxisGridJson4Copy_FileNameSuffix}");
            }
            else
            {
                statistic_FilePath_Log = system.IO.Path.Combine(GlobalFixedConfig.mDwg2UgmData_FolderPath, $"{complete_FileNamePrefix}_{GlobalConfig.mStatsLog_FileNameSuffix}");
            }
            // mFlag true tells the callers that all paths were built.
            outputs = new OutputsFilePath(true, complete_FileNamePrefix, rawGraphJson_FilePath, axisGridJson_FilePath, statistic_FilePath_Log);
            return outputs;
        }
        /// <summary>
        /// Resolves both paths to absolute form and tests containment by prefix, ignoring case. The
        /// base always ends with exactly one separator, so D:\data accepts D:\data\a.dwg but
        /// rejects D:\data2\a.dwg and the folder D:\data itself. D:\data\..\a.dwg resolves to
        /// D:\a.dwg and is rejected. An empty or null folder means the current directory.
        /// </summary>
        private static bool IsInsideFolder(string folderPath, string candidatePath)
        {
            string baseFull = system.IO.Path.GetFullPath(string.IsNullOrEmpty(folderPath) ? "." : folderPath)
                .TrimEnd(system.IO.Path.DirectorySeparatorChar, system.IO.Path.AltDirectorySeparatorChar) + system.IO.Path.DirectorySeparatorChar;
            string candidateFull = system.IO.Path.GetFullPath(candidatePath);
            return candidateFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Copies each produced JSON to its target, replacing any existing file. A null source or
        /// target, or a missing source, skips that file. Exceptions are only logged, so a failed
        /// copy leaves mStatus as it was.
        /// </summary>
        private void CopyJson2Pcta(string rawGraphJson_FilePath, string tarRawGraphJson_FilePath, string axisGridJson_FilePath, string tarAxisGridJson_FilePath)
        {
            try
            {
                if (rawGraphJson_FilePath != null && System.IO.File.Exists(rawGraphJson_FilePath) && tarRawGraphJson_FilePath != null)
                {
                    if (tarRawGraphJson_FilePath != null && File.Exists(tarRawGraphJson_FilePath))
                    {
                        File.Delete(tarRawGraphJson_FilePath);
                    }
                    System.IO.File.Copy(rawGraphJson_FilePath, tarRawGraphJson_FilePath, true);
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                        new List<string>() {
                            $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                            $"rawGraphJson_FilePath: {rawGraphJson_FilePath}",
                            $"tarRawGraphJson_FilePath: {tarRawGraphJson_FilePath}",
                            $">>>>========>>>> Copy File to PCTA Success! <<<<========<<<<"});
                }
                if (axisGridJson_FilePath != null && System.IO.File.Exists(axisGridJson_FilePath) && tarAxisGridJson_FilePath != null)
                {
                    if (tarAxisGridJson_FilePath != null && File.Exists(tarAxisGridJson_FilePath))
                    {
                        File.Delete(tarAxisGridJson_FilePath);
                    }
                    System.IO.File.Copy(axisGridJson_FilePath, tarAxisGridJson_FilePath, true);
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                        new List<string>() {
                            $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                            $"axisGridJson_FilePath: {axisGridJson_FilePath}",
                            $"tarAxisGridJson_FilePath: {tarAxisGridJson_FilePath}",
                            $">>>>========>>>> Copy File to PCTA Success! <<<<========<<<<"});
                }
            }
            catch (System.Exception ex)
            {
                UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                    new List<string>() {
                        $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                        $"StackTrace:{ex.StackTrace}\nMessage:{ex.Message}\n",
                        $">>>>========>>>> Copy File to PCTA Exception! <<<<========<<<<"});
            }
        }
        /// <summary>
        /// Uploads the raw graph and, when it exists, the axis grid JSON, then calls
        /// MingDao.Update_Encap. Any failure sets Fail and returns its message. Only when all steps
        /// succeed does the status become Success, with the remote graph path kept in
        /// mGraphJsonAly. The uploads are plain synchronous calls; the delay is the only await.
        /// </summary>
        private async Task<string> TransAsync(string rowId, string reqOrigin, string reqSrc, string drawingType, string rawGraphJson_FilePath, string axisGridJson_FilePath, bool isROI, bool isTangent)
        {
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>() {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $"StatusEnum: {mStatus.mStatEnum.ToString()}",
                    $"StatusResult: {mStatus.mResult}",
                    $">>>>========>>>> TransAsync Start! <<<<========<<<<"});

            // 第二步，更新状态为转换
            mStatus.mStatEnum = StatEnum.Uploading;
            mStatus.mResult = "Wait uploading!";
            // The status is Uploading during this 500 ms delay. ConfigureAwait(false) lets the
            // rest of the method continue on a pool thread, so callers blocking on Wait() do not
            // stop it from finishing.
            await Task.Delay(500).ConfigureAwait(false);
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>() {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $"StatusEnum: {mStatus.mStatEnum.ToString()}",
                    $"StatusResult: {mStatus.mResult}",
                    $">>>>========>>>> TransAsync Middle! <<<<========<<<<"});

            // 第二步，进行任务操作
            if (rawGraphJson_FilePath != null && File.Exists(rawGraphJson_FilePath))
            {
                // 第二步.1，上传Graph，通知MingDao
                string rawGraphJson_AlyPath = $"{GlobalConfig.mRawGraphJson_AlyPrefix}/{rowId}{GlobalConfig.mRawGraphJson4Trans_FileNameSuffix}";
                
                // 带重试功能，继续持续上传
                bool successFlag_UploadGraph2Aly = TryEncapsulation.TryUpload2Aly(rawGraphJson_FilePath, rawGraphJson_AlyPath);
                // TryUpload2Aly returns a single success flag for the whole upload. A false result
                // ends the task before the axis grid or the notification is tried.
                if (!successFlag_UploadGraph2Aly)
                {
                    mStatus.mStatEnum = StatEnum.Fail;
                    mStatus.mResult = $"Fail: {rawGraphJson_FilePath} upload to Aliyun fail\n";
                    return mStatus.mResult;
                }
                // A missing axis grid file, as in full-drawing runs, is not an error; only the raw
                // graph is required.
                if (axisGridJson_FilePath != null && File.Exists(axisGridJson_FilePath))
                {
                    // Remote names are built from rowId, not from the local file names: rowId 42
                    // gives the raw graph prefix, a slash, 42 and the axis grid suffix. The axis
                    // grid shares the raw graph's remote prefix.
                    string axisGridJson_AlyPath = $"{GlobalConfig.mRawGraphJson_AlyPrefix}/{rowId}{GlobalConfig.mAxisGridJson4Trans_FileNameSuffix}";

                    // 带重试功能，继续持续上传
                    bool successFlag_UploadAxisGrid2Aly = TryEncapsulation.TryUpload2Aly(axisGridJson_FilePath, axisGridJson_AlyPath);
                    if (!successFlag_UploadAxisGrid2Aly)
                    {
                        mStatus.mStatEnum = StatEnum.Fail;
                        mStatus.mResult = $"Fail: {axisGridJson_FilePath} upload to Aliyun fail\n";
                        return mStatus.mResult;
                    }
                }

                // The MingDao object is built from the request origin and source. Update_Encap
                // gets the region and tangent flags from parsing, along with rowId and
                // drawingType.
                MingDao mingDao = new MingDao(reqOrigin, reqSrc);
                bool successFlag_TransGraph2MingDao = mingDao.Update_Encap(isROI, isTangent, rowId, drawingType);
                if(!successFlag_TransGraph2MingDao)
                {
                    mStatus.mStatEnum = StatEnum.Fail;
                    mStatus.mResult = $"Fail: trans graph to MingDao fail\n";
                    return mStatus.mResult;
                }
                // 第三步，更新状态为解析成功
                mStatus.mStatEnum = StatEnum.Success;
                // mResult and mGraphJsonAly both carry the remote graph path, so a status reader
                // sees where the result was stored.
                mStatus.mResult = $"Success {rawGraphJson_AlyPath}";
                mStatus.mGraphJsonAly = rawGraphJson_AlyPath;
            }
            else
            {
                // Reached when parsing failed or did not produce the file. The parse error already
                // in mResult is replaced by this message.
                mStatus.mStatEnum = StatEnum.Fail;
                mStatus.mResult = $"Fail: rawGragh.json not exist\n";
                return mStatus.mResult;
            }
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>() {
                    $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    $"StatusEnum: {mStatus.mStatEnum.ToString()}",
                    $"StatusResult: {mStatus.mResult}",
                    $">>>>========>>>> TransAsync Success! <<<<========<<<<"});
            // 表现一个 Task 任务已成功完成
            return mStatus.mResult;
        }
        /// <summary>
        /// 心跳查询进度的任务
        /// </summary>
        /// <param name="dwg_FilePath"></param>
        public void HeartBeat(string dwg_FilePath, ResolverSchedule sch)
        {
            // Blocks the calling thread and writes to heartBeat.log in the DWG's folder until
            // mStatus reads Success or Fail. While the status is Resolving it adds a progress line
            // about every two seconds. It must run on a different thread from the parsing, because
            // only another thread's writes to mStatus end the loop.
            DateTime O1 = DateTime.Now;
            //生成文件目录
            string folder_Path = dwg_FilePath.Substring(0, dwg_FilePath.LastIndexOf("\\"));
            // The folder is everything before the last backslash, so a path without a backslash
            // makes Substring throw.
            string heartBeat_FilePath = string.Format(@"{0}\heartBeat.log", folder_Path);
            // The old log is removed so that append mode starts on an empty file for this run.
            if (File.Exists(heartBeat_FilePath))
            {
                File.Delete(heartBeat_FilePath);
            }
            using (StreamWriter sw = new StreamWriter(heartBeat_FilePath, true))
            {
                sw.WriteLine($"Resolving:Begin_{DateTime.Now.ToString("yyyyMMdd-hhmmss-ffff")}\n");
                sw.Flush();
                while (true)
                {
                    // Only Success or Fail ends the loop. In any other state the loop just checks
                    // again.
                    if (mStatus.mStatEnum == StatEnum.Success || mStatus.mStatEnum == StatEnum.Fail)
                        break;
                    DateTime O2 = DateTime.Now;
                    if ((O2 - O1).TotalMilliseconds > 2000 && mStatus.mStatEnum == StatEnum.Resolving)
                    {
                        // Progress is the share of scheduled items done: 250 of 1000 gives
                        // 25.0000%. The division is in double, so a zero mAllSch gives Infinity or
                        // NaN rather than an exception.
                        double schPercent = (double)sch.mCurSch_Count / sch.mAllSch * 100.0;
                        string tempHeartInfo = $"Resolving:{DateTime.Now.ToString("yyyyMMdd-hhmmss-ffff")}_{sch.mCurSch_Count}_{schPercent.ToString("0.0000")}%\n";
                        // The progress line also replaces mResult, so status readers see the same
                        // text as the log.
                        mStatus.mResult = tempHeartInfo;
                        sw.WriteLine(tempHeartInfo);
                        sw.Flush();
                        O1 = O2;
                        // After each line the thread sleeps two seconds. Together with the
                        // over-2000 ms check, this keeps lines at least two seconds apart.
                        Thread.Sleep(2000);
                    }
                }
                // The end line is written once, after Success or Fail is seen.
                sw.WriteLine($"Resolving:End_{DateTime.Now.ToString("yyyyMMdd-hhmmss-ffff")}\n");
                sw.Flush();
                sw.Close();
            }
        }
    }
}
