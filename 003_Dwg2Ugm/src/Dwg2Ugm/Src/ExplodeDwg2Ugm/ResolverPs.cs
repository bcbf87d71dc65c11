/*
 * Tracks which space a group of entities belongs to and converts points between paper space and
 * model space through viewports. A ResolverPs starts in model space or, for names prefixed
 * "PaperSpace_", in the Ps_Vp stage, with the matching layout's block table record looked up in
 * the active document. During Ps_Vp it collects one VpInfo per viewport, and during Ps_Ps
 * UpdateMat folds a further matrix into every viewport. TransPoint4Add then maps a point according
 * to the stage of the resolver passed to it.
 */
using Gssoft.Gscad.ApplicationServices;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using System.Collections.Generic;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Per-viewport data: outline points in paper space, the paper-to-model matrix, and the outline
    /// points in model space.
    /// </summary>
    public class VpInfo
    {
        public List<Point3d> mVpVer_Ps;
        public Matrix3d mVpMat_Ps2Ms;
        public List<Point3d> mVpVer_Ms;
        public VpInfo(List<Point3d> _vpVer_Ps, Matrix3d _vpMat_Ps2Ms, List<Point3d> _vpVer_Ms)
        {
            mVpVer_Ps = _vpVer_Ps;
            mVpMat_Ps2Ms = _vpMat_Ps2Ms;
            mVpVer_Ms = _vpVer_Ms;
        }
    }
    public class ResolverPs
    {
        public string mSpaceName;
        public SpaceStage mSpaceStage;//modelSapce,Ps_Ps,Ps_Ms
        public BlockTableRecord mPsBtr;//只用name匹配，matrix Ps_Vp2Ms会有偏差，需要先通过向头部矩阵，即Layout距离原点的变换值+Vp距离原点的变换值--距离匹配
        public List<VpInfo> mVpInfos;//完善矩阵:参考点Ps + mat --> Ms + Ms2Ms
        //这个BlockTableRecord的模型空间真正对应着布局空间，看来ps.elems是通过副本标识读取的，guid相符，但对象不准，若不想用findboundary，那么就必须提前setLayout
        //||BlockTableRecord可用Name代替
        public ResolverPs(string _spaceName = "")
        {
            mSpaceName = _spaceName;
            // Names starting with "PaperSpace_" start in Ps_Vp (the viewports are gathered first);
            // any other name, including the default empty one, is model space.
            mSpaceStage = _spaceName.StartsWith("PaperSpace_") ? SpaceStage.Ps_Vp : SpaceStage.Ms;
            mPsBtr = GetPsBtrFromName();
            mVpInfos = new List<VpInfo>();
        }
        private BlockTableRecord GetPsBtrFromName()
        {
            BlockTableRecord ps = null;
            // Model space needs no layout, so mPsBtr stays null, as it also does when no layout
            // name matches.
            if (mSpaceStage != SpaceStage.Ms)
            {
                // Removes the prefix to get the layout name, for example "PaperSpace_A1" gives
                // "A1", which must equal LayoutName exactly.
                var layoutName = mSpaceName.Replace("PaperSpace_", "");
                var doc = Gssoft.Gscad.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                var db = doc.Database;
                using (var trans = db.TransactionManager.StartTransaction())
                {
                    var layoutDict = trans.GetObject(db.LayoutDictionaryId, OpenMode.ForRead) as DBDictionary;
                    foreach (var layoutItem in layoutDict)
                    {
                        if (layoutItem.Value != ObjectId.Null)
                        {
                            var layout = trans.GetObject(layoutItem.Value, OpenMode.ForRead) as Layout;
                            if (layout != null && layoutName == layout.LayoutName && layout.BlockTableRecordId != ObjectId.Null)
                            {
                                ps = trans.GetObject(layout.BlockTableRecordId, OpenMode.ForRead) as BlockTableRecord;
                                break;
                            }
                        }
                    }
                    // The lookup only reads, so the transaction is aborted instead of committed.
                    trans.Abort();
                }
            }
            return ps;
        }
        public void AddVp(List<Point3d> vpVer_Ps, Matrix3d vpMat_Ps2Ms, List<Point3d> vpVer_Ms)
        {
            // Viewports are recorded only during Ps_Vp; calls in any other stage are ignored.
            if (mSpaceStage == SpaceStage.Ps_Vp)
            {
                mVpInfos.Add(new VpInfo(vpVer_Ps, vpMat_Ps2Ms, vpVer_Ms));
            }
        }
        public void UpdateMat(Matrix3d matrix)
        {
            // Only in Ps_Ps: the new matrix is applied after each viewport's existing
            // paper-to-model mapping, and the model-space outline is rebuilt with the same matrix
            // so the two stay consistent; the paper-space outline is left as is.
            if (mSpaceStage == SpaceStage.Ps_Ps)
            {
                for (int i = 0; i < mVpInfos.Count; i++)
                {
                    mVpInfos[i].mVpMat_Ps2Ms = matrix * mVpInfos[i].mVpMat_Ps2Ms;
                    List<Point3d> replace_Ms = new List<Point3d>();
                    for (int j = 0; j < mVpInfos[i].mVpVer_Ms.Count; j++)
                    {
                        replace_Ms.Add(matrix * mVpInfos[i].mVpVer_Ms[j]);
                    }
                    mVpInfos[i].mVpVer_Ms = replace_Ms;
                }
            }
        }
        /// <summary>
        /// 为了检测多布局下的containsWithBoundaryPolygon操作工程是否合理，make sure合理性
        /// </summary>
        /// <param name="isROI"></param>
        public bool IsVpValid(bool isROI)
        {
            // With isROI, two or more viewports are invalid; zero or one viewport, or isROI false,
            // counts as valid.
            if (isROI && mVpInfos.Count >= 2)
                return false;
            return true;
        }
        /// <summary>
        /// Reads the stage and viewports of the ps argument, not of this instance. Only two cases
        /// change the point: ROI in Ps_Ps maps it through the first viewport's matrix, and non-ROI
        /// in Ps_Ms with vpIndex other than -1 maps it back through the inverse of that viewport's
        /// matrix; all other cases, Ps_Vp included, return it unchanged.
        /// </summary>
        public Point3d TransPoint4Add(Point3d oriP, bool isROI, ResolverPs ps, int vpIndex)
        {
            Point3d retP = oriP;
            if (isROI)
            {
                if (ps.mSpaceStage == SpaceStage.Ms)
                {
                    retP = oriP;
                }
                else if (ps.mSpaceStage == SpaceStage.Ps_Ps)
                {
                    // Needs at least one recorded viewport; when IsVpValid is true for ROI there
                    // is at most one, so index 0 is the only candidate.
                    retP = ps.mVpInfos[0].mVpMat_Ps2Ms * oriP;
                }
                else if (ps.mSpaceStage == SpaceStage.Ps_Ms)
                {
                    retP = oriP;
                }
            }
            else
            {
                if (ps.mSpaceStage == SpaceStage.Ms)
                {
                    retP = oriP;
                }
                else if (ps.mSpaceStage == SpaceStage.Ps_Ps)
                {
                    retP = oriP;
                }
                else if (ps.mSpaceStage == SpaceStage.Ps_Ms)
                {
                    if (vpIndex == -1)
                    {
                        retP = oriP;
                    }
                    else
                    {
                        // The inverse turns the paper-to-model matrix into model-to-paper, so the
                        // point goes from model space back to paper space; vpIndex must be a valid
                        // index into mVpInfos.
                        retP = ps.mVpInfos[vpIndex].mVpMat_Ps2Ms.Inverse() * oriP;
                    }
                }
            }
            return retP;
        }
    }
}
