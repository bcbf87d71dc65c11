/*
 * Bundles what is needed to redraw an auto-recognized drawing: a layer-name map, entity sets per
 * layer, line and polyline data per layer, and hatch and solid data. HatchesSolidsInfo sorts a
 * mixed list of hatch and solid entities by runtime type and builds merged boundary loops for each
 * kind. LinesPolysInfo removes short or overlapping segments from a scattered set and then finds
 * loops in what remains. All derived lists are computed when the constructor or SetLineSegs runs,
 * so they do not follow later edits to the input lists.
 */
using System.Collections.Generic;

using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.DatabaseServices;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    public class RedrawAutoRecogDrawingInfo
    {
        public Dictionary<string, string> mLayerNameNew2BcTag_Map;        
        public Dictionary<string, HashSet<Entity2Matrix>> mLayerNameNew2Entities_Map_NotFlt;
        public List<LinesPolysInfo> mLinesPolysInfo_List;
        public HatchesSolidsInfo mHatchesSolidsInfo;

        public RedrawAutoRecogDrawingInfo(Dictionary<string, string> _layerNameNew2BcTag_Map,
                                          Dictionary<string, HashSet<Entity2Matrix>> _layerNameNew2Entities_Map_NotFlt,
                                          List<LinesPolysInfo> _linesPolysInfo_List,
                                          HatchesSolidsInfo _hatchesSolidsInfo)
        {
            // The arguments are stored by reference without copying, so the caller's later changes
            // to these collections show up here.
            mLayerNameNew2BcTag_Map = _layerNameNew2BcTag_Map;
            mLayerNameNew2Entities_Map_NotFlt = _layerNameNew2Entities_Map_NotFlt;
            mLinesPolysInfo_List = _linesPolysInfo_List;            
            mHatchesSolidsInfo = _hatchesSolidsInfo;
        }      
    }

    public class HatchesSolidsInfo
    {
        public List<Entity2Matrix> mHatchSolid2Mat_List;
        public List<Entity2Matrix> mHatch2Mat_List;
        public List<Entity2Matrix> mSolid2Mat_List;
        public List<List<LineSegment3d>> mLineSegs_Loops_Hatch;
        public List<List<LineSegment3d>> mLineSegs_Loops_Solid;
        public List<List<LineSegment3d>> mLineSegs_Loops_HatchSolid;

        public HatchesSolidsInfo(List<Entity2Matrix> _hatchSolid2Mat_List)
        {
            mHatchSolid2Mat_List = _hatchSolid2Mat_List;
            mHatch2Mat_List = new List<Entity2Matrix>();
            mSolid2Mat_List = new List<Entity2Matrix>();
            // An entity that is neither a Hatch nor a Solid stays in mHatchSolid2Mat_List but goes
            // into neither typed list, so it adds no loops.
            for (int i = 0; i < _hatchSolid2Mat_List.Count; i++)
            {
                var hatchOrSolid = _hatchSolid2Mat_List[i].mEntity;
                var hatch = hatchOrSolid as Hatch;
                var solid = hatchOrSolid as Solid;
                if (hatch != null)
                {
                    mHatch2Mat_List.Add(_hatchSolid2Mat_List[i]);
                }
                else if (solid != null)
                {
                    mSolid2Mat_List.Add(_hatchSolid2Mat_List[i]);
                }
            }
            mLineSegs_Loops_Hatch = ResolverHatch.MergeHatches4Get_LineSegsTrans_Loops(mHatch2Mat_List);
            mLineSegs_Loops_Solid = ResolverSolid.MergeSolids4Get_LineSegsTrans_Loops(mSolid2Mat_List);
            // The combined list holds the hatch loops first, then the solid loops; AddRange adds
            // the same inner lists, so editing a loop here also changes it in the per-kind list.
            mLineSegs_Loops_HatchSolid = new List<List<LineSegment3d>>();
            mLineSegs_Loops_HatchSolid.AddRange(mLineSegs_Loops_Hatch);
            mLineSegs_Loops_HatchSolid.AddRange(mLineSegs_Loops_Solid);            
        }
    }

    public class LinesPolysInfo
    {
        public string mLayerNameNew;
        public List<LineSegment3d> mLineSegs_Scatter;
        // 短线段被删除
        public List<LineSegment3d> mLineSegs_DeleteShort;
        public List<List<LineSegment3d>> mLineSegs_Loops_LineNotClosedPoly; // 只是线的组合，没有面的环       

        /// <summary>
        /// Starts with every segment list empty; SetLineSegs can fill them later.
        /// </summary>
        public LinesPolysInfo(string _layerNameNew)
        {
            mLayerNameNew = _layerNameNew;
            mLineSegs_Scatter = new List<LineSegment3d>();
            mLineSegs_DeleteShort = new List<LineSegment3d>();
            mLineSegs_Loops_LineNotClosedPoly = new List<List<LineSegment3d>>();
        }

        public LinesPolysInfo(string _layerNameNew, List<LineSegment3d> _lineSegs_Scatter)
        {
            mLayerNameNew = _layerNameNew;
            SetLineSegs(_lineSegs_Scatter);
        }

        /// <summary>
        /// The order matters: loops are built only from the filtered list, never from the raw
        /// scatter. Calling this again replaces all three lists.
        /// </summary>
        public void SetLineSegs(List<LineSegment3d> _lineSegs_Scatter)
        {
            mLineSegs_Scatter = _lineSegs_Scatter; 
            mLineSegs_DeleteShort = Support.SupportGeoSpace.DeleteLineSegs_ShortOverlaped(_lineSegs_Scatter);
            mLineSegs_Loops_LineNotClosedPoly = Support.SupportGeoSpace.GetLineSegs_Loops_FromScatter(mLineSegs_DeleteShort);
        }
    }
}
