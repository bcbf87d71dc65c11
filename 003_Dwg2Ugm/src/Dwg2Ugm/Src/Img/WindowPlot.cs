/*
 * Plots a drawing file to image files from two session commands, then writes a JSON result that
 * describes what was produced. The single-image command reads a path, an output type and an
 * optional window. It plots that window, or the drawing extents, to one file and records the file
 * name with its box. The multi-image command first shrinks the drawing extents by keeping, again
 * and again, the half of the box that holds the entities. It then cuts the result into a grid of
 * square tiles and plots each tile to a PNG. Drawings read from disk are kept in a shared static
 * list and reused by path, and both commands make the drawing the host's working database while
 * plotting.
 */
using System;
using System.Threading;
using System.IO;
using System.Collections.Generic;
using Gssoft.Gscad.Runtime;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.EditorInput;
using Gssoft.Gscad.ApplicationServices;
using Dwg2Ugm.Src.Support;
using Gssoft.Gscad.Geometry;
using Dwg2Ugm.Src.Log;
using Newtonsoft.Json;
namespace Dwg2Ugm.Src.Img
{
    public class WindowPlot
    {
        /// <summary>
        /// Databases read from disk so far, reused when the same path is asked for again. An entry
        /// matches only when its Filename equals the typed text exactly, so a path that differs in
        /// case or separators reads the file again. Entries are added here and never removed.
        /// </summary>
        public static List<Database> mDBsOpened = new List<Database>();
        /// <summary>
        /// Divisor of the model-space entity count that gives the threshold for the blank-area
        /// filter. With 500 entities and a divisor of 10, the threshold is 50.
        /// </summary>
        public static double mRatio = 10;
        /// <summary>
        /// Side length, in drawing units, of each square tile that the multi-image command cuts the
        /// drawing into.
        /// </summary>
        public static double mPrintAccuracy = 1.2e5;
        /// <summary>
        /// Prompts in order for a .dwg path, an output type and two optional corner points, then
        /// plots one image and writes "&lt;base&gt;_res.json" next to the drawing. Every failure
        /// ends the command with a "Fail" message on the command line and writes no JSON.
        /// </summary>
        [CommandMethod("UWindowDwg2Img", CommandFlags.Session)]
        public static void WindowPlotImgFromDwg()
        {
            Gssoft.Gscad.ApplicationServices.Document docCurr = Gssoft.Gscad.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Gssoft.Gscad.DatabaseServices.Database dbWorking = null;
            // The drawing is made the working database for the plot; the one before is restored after it.
            Gssoft.Gscad.DatabaseServices.Database dbPrevious = HostApplicationServices.WorkingDatabase;
            Gssoft.Gscad.EditorInput.Editor editor = docCurr.Editor;
            string dwgPath = "";
            string dwgName = "";
            Gssoft.Gscad.Geometry.Point3d boxLeftBottom = Gssoft.Gscad.Geometry.Point3d.Origin;
            Gssoft.Gscad.Geometry.Point3d boxRightUp = Gssoft.Gscad.Geometry.Point3d.Origin;
            //inputOptions
            PromptStringOptions idOptions = new PromptStringOptions("DwgFilePath:");
            PromptStringOptions typeOptions = new PromptStringOptions("Type:");
            PromptPointOptions firstOptions = new PromptPointOptions("First:");
            PromptPointOptions secondOptions = new PromptPointOptions("Second:");
            //promptResults
            PromptResult dwgPathRes = null;
            PromptResult typeRes = null;
            PromptPointResult boxLeftBottomRes = null;
            PromptPointResult boxRightUpRes = null;
            bool dbOpened = false;
            // Pressing Enter at the point prompts is accepted, and it leads to plotting the whole
            // drawing extents instead of a window.
            firstOptions.AllowNone = true;
            secondOptions.AllowNone = true;
            dwgPathRes = editor.GetString(idOptions);
            if (dwgPathRes is not null && dwgPathRes.Status == PromptStatus.OK)
            {
                dwgPath = dwgPathRes.StringResult;
                // The path must contain ".dwg" and exist. This also guarantees that a '.' is
                // present for the extension cut made when the output name is built.
                if (dwgPath is not null && dwgPath.Contains(".dwg") && File.Exists(dwgPath))
                {
                    // Reuses a database already read for this exact path instead of reading the
                    // file again; making it the working database is what dbWorking picks up below.
                    for (int i = 0; i < mDBsOpened.Count; i++)
                    {
                        if (mDBsOpened[i].Filename == dwgPath)
                        {
                            HostApplicationServices.WorkingDatabase = mDBsOpened[i];
                            dbOpened = true;
                            break;
                        }
                    }
                    if (!dbOpened)
                    {
                        Database db = null;
                        try
                        {
                            db = new Database(false, true);
                            db.ReadDwgFile(dwgPath, FileShare.ReadWrite, true, "");
                            // CloseInput(true) finishes loading the whole file, so the cached
                            // database does not depend on the file staying open.
                            db.CloseInput(true);
                        }
                        catch (System.Exception ex)
                        {
                            editor.WriteMessage($"\nFail:Read .dwg failed\nStackTrace:{ex.StackTrace}\nMessage:{ex.Message}\n");
                            return;
                        }
                        // Only a database that was read without an exception is cached and used.
                        mDBsOpened.Add(db);
                        HostApplicationServices.WorkingDatabase = db;
                        dbOpened = true;
                    }
                    dbWorking = HostApplicationServices.WorkingDatabase;
                }
                else
                {
                    editor.WriteMessage("\nFail:Not exist .dwg with this path\n"); return;
                }
            }
            else
            {
                editor.WriteMessage("\nFail:Get .dwg path failed\n"); return;
            }
            if (dbOpened && dbWorking != null)
            {
                // The type is asked for before the points; its result is only looked at later,
                // when the file name is built.
                typeRes = editor.GetString(typeOptions);
                boxLeftBottomRes = editor.GetPoint(firstOptions);
                if (boxLeftBottomRes is not null && boxLeftBottomRes.Status == PromptStatus.OK)
                {
                    boxLeftBottom = boxLeftBottomRes.Value;
                    // The second corner is asked for only when the first one was given.
                    boxRightUpRes = editor.GetPoint(secondOptions);
                    if (boxRightUpRes is not null && boxRightUpRes.Status == PromptStatus.OK)
                    {
                        boxRightUp = boxRightUpRes.Value;
                    }
                }
                List<Gssoft.Gscad.Geometry.Point3d> boundingBoxOuter = null;
                // A window needs both corners. Otherwise the database extents become the box, and
                // the plot below uses Extents instead of Window.
                if (boxLeftBottomRes is not null && boxLeftBottomRes.Status == PromptStatus.OK && boxRightUpRes is not null && boxRightUpRes.Status == PromptStatus.OK)
                {
                    boundingBoxOuter = SupportGeoSpace.GetLdRuFromPoly(new List<Gssoft.Gscad.Geometry.Point3d> { boxLeftBottom, boxRightUp });
                }
                else
                {
                    #pragma warning disable CA1416
                    if (dbWorking.Extmin != null && dbWorking.Extmax != null)
                    {
                        boundingBoxOuter = new List<Gssoft.Gscad.Geometry.Point3d> { dbWorking.Extmin, dbWorking.Extmax };
                    }
                    else
                    {
                        editor.WriteMessage($"\nFail:Database.Extmin or Extmax is null\n");
                        return;
                    }
                }
                // Strips the extension from the drawing path, so outputs land beside the drawing
                // under the same base name.
                string withoutExtension = dbWorking.Filename.Substring(0, dbWorking.Filename.LastIndexOf('.'));
                DateTime nowTime = DateTime.Now;
                string timeFrag = nowTime.ToString("yyyyMMdd-hhmmss");
                // The corners are cut to whole numbers by the int cast. For "plan.dwg" and corners
                // (10.7, 20.2) and (300.9, 400), this gives "plan_<time>_10_20_300_400".
                string pathFrag = $"{withoutExtension}_{timeFrag}_{(int)boundingBoxOuter[0].X}_{(int)boundingBoxOuter[0].Y}_{(int)boundingBoxOuter[1].X}_{(int)boundingBoxOuter[1].Y}";
                string imgName = "";
                // Only the exact lowercase texts "jpg", "png" and "pdf" pick their own extension.
                // Any other text, or a cancelled type prompt, gives a .jpg name.
                if (typeRes is not null && typeRes.Status == PromptStatus.OK)
                {
                    string type = typeRes.StringResult;
                    switch (type)
                    {
                        case "jpg":
                            imgName = $"{pathFrag}.jpg";
                            break;
                        case "png":
                            imgName = $"{pathFrag}.png";
                            break;
                        case "pdf":
                            imgName = $"{pathFrag}.pdf";
                            break;
                        default:
                            imgName = $"{pathFrag}.jpg";
                            break;
                    }
                }
                else
                {
                    imgName = $"{pathFrag}.jpg";
                }
                // The result JSON shares the image's base name, as in
                // "plan_<time>_10_20_300_400_res.json".
                string jsonPath = $"{pathFrag}_res.json";
                try
                {
                    object oldOption = Gssoft.Gscad.ApplicationServices.Core.Application.GetSystemVariable("BACKGROUNDPLOT");
                    // Background plotting is turned off so the plot is finished when PlotImg
                    // returns and the existence check below can see the file. The earlier value is
                    // put back after the plot.
                    Gssoft.Gscad.ApplicationServices.Core.Application.SetSystemVariable("BACKGROUNDPLOT", 0);
                    // The same both-corners test as above picks a window plot of the picked box or
                    // an extents plot; the box is passed in both cases.
                    if (boxLeftBottomRes is not null && boxLeftBottomRes.Status == PromptStatus.OK && boxRightUpRes is not null && boxRightUpRes.Status == PromptStatus.OK)
                    {
                        ImgGenerator.PlotImg(docCurr, dbWorking, imgName, "multiColor", PlotType.Window, boundingBoxOuter);
                    }
                    else
                    {
                        ImgGenerator.PlotImg(docCurr, dbWorking, imgName, "multiColor", PlotType.Extents, boundingBoxOuter);
                    }
                    Gssoft.Gscad.ApplicationServices.Core.Application.SetSystemVariable("BACKGROUNDPLOT", oldOption);
                }
                catch (System.Exception ex)
                {
                    editor.WriteMessage($"\nFail:Plot exception====Database fileName:{dbWorking.Filename}\nStackTrace:{ex.StackTrace}\nMessage:{ex.Message}\nString:{ex.ToString()}\n");
                    return;
                }
                finally
                {
                    // Runs after success and after the early return in the catch, so the caller's
                    // working database is set back before any file checks.
                    HostApplicationServices.WorkingDatabase = dbPrevious;
                }
                // A missing image after plotting is reported as a failure, and no JSON is written.
                if (File.Exists(imgName))
                {
                    // If another process still holds the image, the command stops before writing
                    // any JSON.
                    if (SupportFile.IsFileUsing(imgName))
                    {
                        editor.WriteMessage($"\nFail outer after generate:{imgName} is occupied by other process\n"); return;
                    }
                    // The JSON records the image path and the same two-point box used for the plot
                    // and the file name.
                    ImgOut resOut = new ImgOut(imgName, boundingBoxOuter);
                    string resOutJson = JsonConvert.SerializeObject(resOut);
                    // A result JSON left by an earlier run with the same name is removed first. If
                    // another process holds it, the command stops instead.
                    if (File.Exists(jsonPath))
                    {
                        if (SupportFile.IsFileUsing(jsonPath))
                        {
                            editor.WriteMessage($"\nFail outer:{jsonPath} is occupied by other process\n"); return;
                        }
                        File.Delete(jsonPath);
                    }
                    File.WriteAllText(jsonPath,resOutJson);
                    editor.WriteMessage($"\nSuccess {jsonPath}\n");
                }
                else
                {
                    editor.WriteMessage($"\nFail:Not exist img\n");
                }
            }
            else
            {
                editor.WriteMessage($"\nFail:Null database\n");
            }
        }

        /// <summary>
        /// Reads a .dwg path and trims blank margins off the drawing extents. It plots the
        /// remaining area as a grid of PNG tiles into a folder named after the drawing and checks
        /// that every tile exists. It then writes "&lt;base&gt;_res.json" listing the tiles, the
        /// grid's overall box and its row and column counts. A log file beside the drawing records
        /// the filter steps and the tile names.
        /// </summary>
        [CommandMethod("UWindowDwg2Imgs", CommandFlags.Session)]
        public static void WindowPlotImgsFromDwg()
        {
            Gssoft.Gscad.ApplicationServices.Document docCurr = Gssoft.Gscad.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Gssoft.Gscad.DatabaseServices.Database dbWorking = null;
            // The drawing is made the working database for the plot; the one before is restored after it.
            Gssoft.Gscad.DatabaseServices.Database dbPrevious = HostApplicationServices.WorkingDatabase;
            Gssoft.Gscad.EditorInput.Editor editor = docCurr.Editor;
            string dwgPath = "";
            //inputOptions
            PromptStringOptions idOptions = new PromptStringOptions("DwgFilePath:");
            //promptResults
            PromptResult dwgPathRes = null;
            bool dbOpened = false;
            dwgPathRes = editor.GetString(idOptions);
            if (dwgPathRes is not null && dwgPathRes.Status == PromptStatus.OK)
            {
                dwgPath = dwgPathRes.StringResult;
                if (dwgPath is not null && dwgPath.Contains(".dwg") && File.Exists(dwgPath))
                {
                    for (int i = 0; i < mDBsOpened.Count; i++)
                    {
                        if (mDBsOpened[i].Filename == dwgPath)
                        {
                            HostApplicationServices.WorkingDatabase = mDBsOpened[i];
                            dbOpened = true;
                            break;
                        }
                    }
                    if (!dbOpened)
                    {
                        Database db = null;
                        try
                        {
                            db = new Database(true, true);
                            db.ReadDwgFile(dwgPath, FileShare.ReadWrite, true, "");
                            db.CloseInput(true);
                        }
                        catch (System.Exception ex)
                        {
                            editor.WriteMessage($"\nFail:Read .dwg failed\nStackTrace:{ex.StackTrace}\nMessage:{ex.Message}\n");
                            return;
                        }
                        mDBsOpened.Add(db);
                        HostApplicationServices.WorkingDatabase = db;
                        dbOpened = true;
                    }
                    dbWorking = HostApplicationServices.WorkingDatabase;
                }
                else
                {
                    editor.WriteMessage("\nFail:Not exist .dwg with this path\n"); return;
                }
            }
            else
            {
                editor.WriteMessage("\nFail:Get .dwg path failed\n"); return;
            }
            if (dbOpened && dbWorking != null)
            {
                Extents3d initModelSpace;
                // The drawing extents are the starting box for the blank-area filter, and their
                // cut-down corners go into the base name.
                if (dbWorking.Extmin != null && dbWorking.Extmax != null)
                {
                    initModelSpace = new Extents3d(dbWorking.Extmin, dbWorking.Extmax);
                }
                else
                {
                    editor.WriteMessage($"\nFail:Database.Extmin or Extmax is null\n");
                    return;
                }
                string withoutExtension = dbWorking.Filename.Substring(0, dbWorking.Filename.LastIndexOf('.'));
                DateTime nowTime = DateTime.Now;
                string timeFrag = nowTime.ToString("yyyyMMdd-hhmmss");
                string pathFrag = $"{withoutExtension}_{timeFrag}_{(int)initModelSpace.MinPoint.X}_{(int)initModelSpace.MinPoint.Y}_{(int)initModelSpace.MaxPoint.X}_{(int)initModelSpace.MaxPoint.Y}";
                string jsonPath = $"{pathFrag}_res.json";
                string multiConLogPath = $"{pathFrag}_imgs.log";
                // The tiles go into a folder whose path is the drawing path without ".dwg":
                // "plan.dwg" gives a folder "plan" beside it.
                string verticalImgsPath = withoutExtension;
                // The log file is created before filtering because FilterBlankArea appends its
                // steps to it.
                UniversalLogGenerator.CreateLogFile(multiConLogPath);
                if (!Directory.Exists(verticalImgsPath))
                {
                    Directory.CreateDirectory(verticalImgsPath);
                }
                //删除空白区块
                Extents3d filteredBBox = FilterBlankArea(initModelSpace, dbWorking, multiConLogPath);
                //部分生成
                List<List<Extents3d>> printAreas = GenerateAllPrintAreas(filteredBBox);
                List<string> allImgs = new List<string>();
                //输出日志
                List<string> multiConLogOuts = new List<string> { $"ThreadId: {Thread.CurrentThread.ManagedThreadId}", $"{printAreas.Count} * {(printAreas.Count > 0 ? printAreas[0].Count : 0)}" };
                editor.WriteMessage($"\nSize:{printAreas.Count} * {(printAreas.Count > 0 ? printAreas[0].Count : 0)}\n");
                for (int i = 0; i < printAreas.Count; i++)
                {
                    for (int j = 0; j < printAreas[i].Count; j++)
                    {
                        Extents3d printArea = printAreas[i][j];
                        List<Point3d> pointsOut = new List<Point3d>() { printArea.MinPoint, printArea.MaxPoint };
                        // Tiles are named by zero-padded row and column, so row 3, column 12 is
                        // "0003_0012.png".
                        string imgName = Path.Combine(verticalImgsPath, $"{i.ToString("D4")}_{j.ToString("D4")}.png");
                        multiConLogOuts.Add(imgName);
                        #pragma warning disable CA1416
                        try
                        {
                            object oldOption = Gssoft.Gscad.ApplicationServices.Core.Application.GetSystemVariable("BACKGROUNDPLOT");
                            Gssoft.Gscad.ApplicationServices.Core.Application.SetSystemVariable("BACKGROUNDPLOT", 0);
                            // Each tile is plotted as a window of its own box.
                            ImgGenerator.PlotImg(docCurr, dbWorking, imgName, "multiColor", PlotType.Window, pointsOut);
                            Gssoft.Gscad.ApplicationServices.Core.Application.SetSystemVariable("BACKGROUNDPLOT", oldOption);
                            // allImgs fills row by row, so entry i * columns + j is tile (i, j).
                            allImgs.Add(imgName);
                        }
                        catch (System.Exception ex)
                        {
                            editor.WriteMessage($"\nFail:Plot exception====Database fileName:{dbWorking.Filename}\nStackTrace:{ex.StackTrace}\nMessage:{ex.Message}\n");
                            // On the first failed tile, the working database is set back and the
                            // command ends without JSON. Tiles already plotted stay on disk.
                            HostApplicationServices.WorkingDatabase = dbPrevious;
                            return;
                        }
                    }
                }
                HostApplicationServices.WorkingDatabase = dbPrevious;
                //判断是否已经正确生成
                for (int i = 0; i < printAreas.Count; i++)
                {
                    for (int j = 0; j < printAreas[i].Count; j++)
                    {
                        string imgName = Path.Combine(verticalImgsPath, $"{i.ToString("D4")}_{j.ToString("D4")}.png");
                        if (File.Exists(imgName))
                        {
                            if (SupportFile.IsFileUsing(imgName))
                            {
                                editor.WriteMessage($"\nFail outer after generate:{imgName} is occupied by other process\n"); return;
                            }
                            continue;
                        }
                        else
                        {
                            editor.WriteMessage($"\nFail:Not exist img\n");
                            return;
                        }
                    }
                }
                //判断BBox的范围
                int rowSize = printAreas.Count;
                Extents3d bBoxFinal;
                // Row 0 is the top row and column 0 the left column. So the first tile of the last
                // row gives the grid's lower-left corner, and the last tile of the first row gives
                // its upper-right corner. The log is written to disk only in this branch.
                if (rowSize > 0)
                {
                    int colSize = printAreas[0].Count;
                    Extents3d rightDown = printAreas[rowSize - 1][0];
                    Extents3d leftUp = printAreas[0][colSize - 1];
                    bBoxFinal = new Extents3d(rightDown.MinPoint, leftUp.MaxPoint);
                    multiConLogOuts.Add(bBoxFinal.ToString());
                    UniversalLogGenerator.AppendContents2LogFile4Share(multiConLogPath, multiConLogOuts);
                }
                else
                {
                    editor.WriteMessage($"\nError size: The row count is 0\n");
                    return;
                }
                //输出json
                List<int> size = new List<int>();
                // size holds [rows, columns]; the row count is already known to be above zero at
                // this point.
                if (printAreas.Count > 0)
                {
                    size.Add(printAreas.Count);
                    size.Add(printAreas[0].Count);
                }
                else
                {
                    size.Add(0);
                    size.Add(0);
                }
                ImgsOut resOut = new ImgsOut(allImgs, bBoxFinal, size);
                string resOutJson = JsonConvert.SerializeObject(resOut);
                //输出结果
                if (File.Exists(jsonPath))
                {
                    if (SupportFile.IsFileUsing(jsonPath))
                    {
                        editor.WriteMessage($"\nFail outer:{jsonPath} is occupied by other process\n"); return;
                    }
                    File.Delete(jsonPath);
                }
                File.WriteAllText(jsonPath, resOutJson);
                editor.WriteMessage($"\nSuccess {jsonPath}\n");
            }
            else
            {
                editor.WriteMessage($"\nFail:Null database\n");
            }
        }

        /// <summary>
        /// Cuts a box into a grid of square tiles of side mPrintAccuracy, centred on the box's
        /// centre. The column and row counts are the width and height divided by the tile side,
        /// rounded up and then raised to an even number, so the centre falls on a tile boundary.
        /// The grid therefore covers the box and may reach past it on every side.
        /// </summary>
        public static List<List<Extents3d>> GenerateAllPrintAreas(Extents3d windowExtentsFilter)
        {
            List<List<Extents3d>> res = new List<List<Extents3d>>();
            double centerX = (windowExtentsFilter.MinPoint.X + windowExtentsFilter.MaxPoint.X) / 2;
            double centerY = (windowExtentsFilter.MinPoint.Y + windowExtentsFilter.MaxPoint.Y) / 2;
            int printColumnSize = (int)Math.Ceiling((windowExtentsFilter.MaxPoint.X - windowExtentsFilter.MinPoint.X) / mPrintAccuracy);
            int printRowSize = (int)Math.Ceiling((windowExtentsFilter.MaxPoint.Y - windowExtentsFilter.MinPoint.Y) / mPrintAccuracy);
            if (printColumnSize % 2 == 1)
            {
                printColumnSize += 1;
            }
            if (printRowSize % 2 == 1)
            {
                printRowSize += 1;
            }
            // The centre is cut to whole units before the offset. Example: a box from (0, 0) to
            // (250000, 100000) gives ceil(2.08)=3 columns, raised to 4, and ceil(0.83)=1 row,
            // raised to 2. The left edge is 125000 − 2×120000 = −115000 and the top edge is 50000
            // + 120000 = 170000.
            double extendLeftX = (int)(centerX) - (printColumnSize / 2) * mPrintAccuracy;
            double extendRightUpY = (int)(centerY) + (printRowSize / 2) * mPrintAccuracy;
            // Row i spans Y from top − (i+1)·side to top − i·side, and column j spans X from left
            // + j·side to left + (j+1)·side. In the example, row 0 covers Y 50000 to 170000, and
            // the columns end at X 365000.
            for (int i = 0; i < printRowSize; i++)
            {
                List<Extents3d> x = new List<Extents3d>();
                for (int j = 0; j < printColumnSize; j++)
                {
                    Point3d minPoint = new Point3d(extendLeftX + j * mPrintAccuracy, extendRightUpY - (i + 1) * mPrintAccuracy, 0);
                    Point3d maxPoint = new Point3d(extendLeftX + (j + 1) * mPrintAccuracy, extendRightUpY - (i) * mPrintAccuracy, 0);
                    x.Add(new Extents3d(minPoint, maxPoint));
                }
                res.Add(x);
            }
            return res;
        }
        /// <summary>
        /// JSON record for the single-image command: the image path and its box as a list of two
        /// points.
        /// </summary>
        public struct ImgOut
        {
            public string Img;
            public List<Point3d> BoundingBox;
            public ImgOut(string _img, List<Point3d> _boundingBox)
            {
                Img = _img;
                BoundingBox = _boundingBox;
            }
        }
        /// <summary>
        /// JSON record for the multi-image command: the tile paths in row order, the grid's overall
        /// box as two points, and [rows, columns].
        /// </summary>
        public struct ImgsOut
        {
            public List<string> Imgs;
            public List<Point3d> BoundingBox;
            public List<int> Size;
            public ImgsOut(List<string> _imgs, List<Point3d> _boundingBox, List<int> _size)
            {
                Imgs = _imgs;
                BoundingBox = _boundingBox;
                Size = _size;
            }
            /// <summary>
            /// Turns extents into a [min, max] point list, so the JSON has the same BoundingBox
            /// shape as with the other constructor.
            /// </summary>
            public ImgsOut(List<string> _imgs, Extents3d _boundingBox, List<int> _size)
            {
                Imgs = _imgs;
                BoundingBox = new List<Point3d> { _boundingBox.MinPoint, _boundingBox.MaxPoint };
                Size = _size;
            }
        }
        /// <summary>
        /// Narrows a box to one half at a time while one half holds the drawing's entities and the
        /// other is nearly empty. The threshold is the total model-space entity count divided by
        /// mRatio. Each pass tries a left/right split first, and tries an up/down split only when
        /// no horizontal half is chosen. The loop ends when neither split picks a half, and every
        /// box it visits is written to the log in one append at the end. Example: with 500 entities
        /// the threshold is 50; left 480 and right 30 keeps the left half, then the next pass tests
        /// that half.
        /// </summary>
        public static Extents3d FilterBlankArea(Extents3d initBBox, Database dbWorking,string imgLog_FilePath)
        {
            int allEntitiesCount = CountAllEntitiesInModelSpace(dbWorking);
            double countRatio = allEntitiesCount / mRatio;
            Extents3d curBBox = new Extents3d(initBBox.MinPoint, initBBox.MaxPoint);
            List<string> lstContents = new List<string> { $"ThreadId: {Thread.CurrentThread.ManagedThreadId}" };
            while (true)
            {
                lstContents.Add(curBBox.ToString());
                // A box with both corners at the origin is the sign that no half was chosen.
                Extents3d leftBBox = FilterBlankAreaLeftRight(curBBox, dbWorking, countRatio);
                if (leftBBox.MinPoint == Point3d.Origin && leftBBox.MaxPoint == Point3d.Origin)
                {
                    Extents3d upBBox = FilterBlankAreaUpDown(curBBox, dbWorking, countRatio);
                    if (upBBox.MinPoint == Point3d.Origin && upBBox.MaxPoint == Point3d.Origin)
                    {
                        break;
                    }
                    else
                    {
                        curBBox = new Extents3d(upBBox.MinPoint, upBBox.MaxPoint);
                    }
                }
                else
                {
                    curBBox = new Extents3d(leftBBox.MinPoint, leftBBox.MaxPoint);
                }
            }
            UniversalLogGenerator.AppendContents2LogFile4Share(imgLog_FilePath, lstContents);
            return curBBox;
        }
        /// <summary>
        /// Splits the box at its middle X. A half is kept only when it holds more than countRatio
        /// entities and the other holds fewer. Both halves above, both below, or either count equal
        /// to the threshold gives the origin box. An entity that crosses the middle line is counted
        /// in both halves.
        /// </summary>
        public static Extents3d FilterBlankAreaLeftRight(Extents3d initBBox, Database dbWorking, double countRatio)
        {
            double minX = initBBox.MinPoint.X;
            double minY = initBBox.MinPoint.Y;
            double maxX = initBBox.MaxPoint.X;
            double maxY = initBBox.MaxPoint.Y;
            double middleX = (minX + maxX) / 2;
            Extents3d bBoxLeft = new Extents3d(new Point3d(minX, minY, 0), new Point3d(middleX, maxY, 0));
            Extents3d bBoxRight = new Extents3d(new Point3d(middleX, minY, 0), new Point3d(maxX, maxY, 0));
            int leftEntitiesCount = CountEntitiesInSelectedBBox(bBoxLeft, dbWorking);
            int rightEntitiesCount = CountEntitiesInSelectedBBox(bBoxRight, dbWorking);
            Extents3d res;
            if (leftEntitiesCount > countRatio && rightEntitiesCount < countRatio)
            {
                res = new Extents3d(bBoxLeft.MinPoint, bBoxLeft.MaxPoint);
            }
            else if (leftEntitiesCount < countRatio && rightEntitiesCount > countRatio)
            {
                res = new Extents3d(bBoxRight.MinPoint, bBoxRight.MaxPoint);
            }
            else
            {
                res = new Extents3d(Point3d.Origin, Point3d.Origin);
            }
            return res;
        }
        /// <summary>
        /// Same rule as the left/right split, applied to an upper and a lower half split at the
        /// middle Y, with the upper half tested first.
        /// </summary>
        public static Extents3d FilterBlankAreaUpDown(Extents3d initBBox, Database dbWorking, double countRatio)
        {
            double minX = initBBox.MinPoint.X;
            double minY = initBBox.MinPoint.Y;
            double maxX = initBBox.MaxPoint.X;
            double maxY = initBBox.MaxPoint.Y;
            double middleY = (minY + maxY) / 2;
            Extents3d bBoxUp = new Extents3d(new Point3d(minX, middleY, 0), new Point3d(maxX, maxY, 0));
            Extents3d bBoxDown = new Extents3d(new Point3d(minX, minY, 0), new Point3d(maxX, middleY, 0));
            int upEntitiesCount = CountEntitiesInSelectedBBox(bBoxUp, dbWorking);
            int downEntitiesCount = CountEntitiesInSelectedBBox(bBoxDown, dbWorking);
            Extents3d res;
            if (upEntitiesCount > countRatio && downEntitiesCount < countRatio)
            {
                res = new Extents3d(bBoxUp.MinPoint, bBoxUp.MaxPoint);
            }
            else if (upEntitiesCount < countRatio && downEntitiesCount > countRatio)
            {
                res = new Extents3d(bBoxDown.MinPoint, bBoxDown.MaxPoint);
            }
            else
            {
                res = new Extents3d(Point3d.Origin, Point3d.Origin);
            }
            return res;
        }
        /// <summary>
        /// Opens its own transaction and walks all of model space on each call. It counts the
        /// entities whose geometric extents SupportGeoSpace.RectsHaveIntersection reports as
        /// meeting the box. An exception while reading one entity's extents skips only that entity.
        /// Each filter pass makes two or four calls, each over every entity.
        /// </summary>
        public static int CountEntitiesInSelectedBBox(Extents3d bBox, Database dbWorking)
        {
            int count = 0;
            using (Transaction tr = dbWorking.TransactionManager.StartTransaction())
            {
                BlockTable bt = tr.GetObject(dbWorking.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord btr = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead) as BlockTableRecord;
                foreach (ObjectId id in btr)
                {
                    Entity ent = tr.GetObject(id, OpenMode.ForRead) as Entity;
                    try
                    {
                        #pragma warning disable CA1416
                        if (ent != null && ent.GeometricExtents != null)
                        {
                            if (SupportGeoSpace.RectsHaveIntersection(ent.GeometricExtents.MinPoint, ent.GeometricExtents.MaxPoint, bBox.MinPoint, bBox.MaxPoint))
                            {
                                count += 1;
                            }
                        }
                    }
                    catch (System.Exception)
                    {

                    }
                }
                tr.Commit();
            }
            return count;
        }
        /// <summary>
        /// Counts every model-space object that is an Entity, wherever it lies; the filter uses
        /// this count once to set its threshold.
        /// </summary>
        public static int CountAllEntitiesInModelSpace(Database dbWorking)
        {
            int count = 0;
            using (Transaction tr = dbWorking.TransactionManager.StartTransaction())
            {
                BlockTable bt = tr.GetObject(dbWorking.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord btr = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead) as BlockTableRecord;
                foreach (ObjectId id in btr)
                {
                    Entity ent = tr.GetObject(id, OpenMode.ForRead) as Entity;
                    if (ent != null)
                    {
                        count += 1;
                    }
                }
                tr.Commit();
            }
            return count;
        }
    }
}
