/*
 * Measures a set of text boxes and, separately, acts as the graphics-interface draw target that an
 * explode regeneration writes into. ResolverMainDraw builds its geometry, context, traits and
 * recognition helpers once in the constructor and hands them to the drawing engine through the
 * WorldDraw overrides. The helpers are also exposed as properties so that geometry callbacks can
 * reach the filter, schedule, axis-grid and other collectors through the draw object.
 * TextInfosCounter does all of its work in its constructor, grouping texts into rows or columns
 * and filling its public count fields.
 */
using Gssoft.Gscad.GraphicsInterface;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.DatabaseServices;
using System;
using System.Collections.Generic;
using Dwg2Ugm.Src.Support;

using static Dwg2Ugm.Src.Support.SupportUniversal;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Draw target for one explode pass; each abstract member of WorldDraw is answered by a helper
    /// object built in the constructor or by a fixed value.
    /// </summary>
    public class ResolverMainDraw : WorldDraw
    {
        private ResolverMainGeometry mMainGeometry;
        private ResolverMainContext mMainContext;
        private ResolverMainTraits mMainTraits;
        private ResolverSerializerCs mSerializer;
        private ResolverFilterComm mFilterComm;
        private ResolverSchedule mSchedule;
        private ResolverAxisGrid mAxisGrid;
        private ResolverCompassCollec mCompassCollec;
        private ResolverAutoRecogDrawing mAutoRecogDrawing;
        private ResolverPs mPs;
        private ResolverAdder mAdder;
        private ResolverImpx mImpx;
        /// <summary>
        /// The viewport resolver is built first and passed only to the geometry object, which also
        /// receives this draw object, so both are tied to the same instance; the region of interest
        /// and database reach only the filter.
        /// </summary>
        public ResolverMainDraw(Database _db, List<Point3d> _rectROI, bool _isDeepenDesign ,string _drawingType,string _spaceName)
        {
            ResolverVpDraw vpRes = new ResolverVpDraw(this,_db);
            mMainGeometry = new ResolverMainGeometry(this, vpRes);
            mMainContext = new ResolverMainContext(_db);
            mMainTraits = new ResolverMainTraits();
            mAdder = new ResolverAdder(this);
            mImpx = new ResolverImpx();

            mSerializer = new ResolverSerializerCs();
            mFilterComm = new ResolverFilterComm(_rectROI,_db);
            mSchedule = new ResolverSchedule();
            mAxisGrid = new ResolverAxisGrid(_isDeepenDesign);
            mCompassCollec = new ResolverCompassCollec();
            mAutoRecogDrawing = new ResolverAutoRecogDrawing(_drawingType);
            mPs = new ResolverPs(_spaceName);
        }
        /// <summary>
        /// Traits is read-only, but the other helpers have setters so a caller can replace one
        /// collector without rebuilding the draw object.
        /// </summary>
        public ResolverMainTraits Traits { get { return mMainTraits; } }
        public ResolverSerializerCs Serializer { get { return mSerializer; } }
        public ResolverSchedule Schedule 
        { 
            get { return mSchedule; } 
            set { mSchedule = value; } 
        }
        public ResolverFilterComm FilterComm
        {
            get { return mFilterComm; }
            set { mFilterComm = value; }
        }
        public ResolverAxisGrid AxisGrid
        {
            get { return mAxisGrid; }
            set { mAxisGrid = value; }
        }
        public ResolverCompassCollec CompassCollec
        {
            get { return mCompassCollec; }
            set { mCompassCollec = value; }
        }
        public ResolverAutoRecogDrawing AutoRecogDrawing 
        { 
            get { return mAutoRecogDrawing; }
            set { mAutoRecogDrawing = value; }
        }
        public ResolverPs Ps
        {
            get { return mPs; }
            set { mPs = value; }
        }
        public ResolverAdder Adder
        {
            get { return mAdder; }
            set  { mAdder = value; }
        }
        public ResolverImpx Impx
        {
            get  { return mImpx; }
            set  { mImpx = value; } 
        }

        /// <summary>
        /// Geometry and RawGeometry hand out the same object, so primitives arriving by either
        /// route reach the same handler.
        /// </summary>
        public override WorldGeometry Geometry
        {
            get { return mMainGeometry; }
        }
        public override SubEntityTraits SubEntityTraits
        {
            get { return mMainTraits; }
        }
        /// <summary>
        /// Reports an explode regeneration and never aborts or drags, so entities emit their full
        /// geometry once.
        /// </summary>
        public override RegenType RegenType
        {
            get { return RegenType.ForExplode; }
        }
        public override bool RegenAbort
        {
            get { return false; }
        }
        public override Gssoft.Gscad.GraphicsInterface.Geometry RawGeometry
        {
            get { return mMainGeometry; }
        }
        /// <summary>
        /// Curved surfaces are asked for 10 isolines.
        /// </summary>
        public override int NumberOfIsolines
        {
            get { return 10; }
        }
        public override bool IsDragging
        {
            get { return false; }
        }
        public override Context Context
        {
            get { return mMainContext; }
        }

        /// <summary>
        /// Every deviation type falls through the switch, so each one gets the same tolerance of
        /// 10.
        /// </summary>
        public override double Deviation(DeviationType deviationType, Point3d pointOnCurve)
        {
            switch (deviationType)
            {
                case DeviationType.MaxDevForCircle:
                    break;
                case DeviationType.MaxDevForCurve:
                    break;
                case DeviationType.MaxDevForBoundary:
                    break;
                case DeviationType.MaxDevForIsoline:
                    break;
                case DeviationType.MaxDevForFacet:
                    break;
            }
            return 10;
        }

    }

    /// <summary>
    /// Holds character, symbol and keyword totals for a text list and decides whether the texts
    /// read better as rows or as columns.
    /// </summary>
    public class TextInfosCounter
    {
        //入参
        public List<TextInfo> mTextInfos = new List<TextInfo>();
        //统计文字数目
        //计算结果
        public String mRc = "";

        public int mCountNrc = 0;
        public int mCountChar = 0;
        public int mCountSymb = 0;
        public int mCountInfo = 0;
        public List<int> mCountCharInEachN = new List<int>();

        public double mAvgCharInN = 0;
        public double mManyOrMidCharTextInBr_RatioChar = 0;

        /// <summary>
        /// All results are ready as soon as the object exists; no further call is needed.
        /// </summary>
        public TextInfosCounter(List<TextInfo> _textInfos)
        {
            mTextInfos = _textInfos;
            CountNrcCharSymbInfoEach(mTextInfos);
        }

        /// <summary>
        /// An empty list skips everything, so mRc stays empty and all counts and ratios stay 0; the
        /// totals are added to the existing field values.
        /// </summary>
        public void CountNrcCharSymbInfoEach(List<TextInfo> textInfos)
        {
            if (textInfos.Count >0)
            {
                //##----check whether change classify parameters-----------------------
                double cha_y = 0;
                double cha_x = 0;
                int cha_rot0_num = 0;
                int cha_rot90_num = 0;
                int tis_num = textInfos.Count;
                for ( int i = 0; i < textInfos.Count; i++)
                {
                    // Box height and width come from the absolute corner differences, so the
                    // result does not depend on which corner is larger.
                    cha_y = cha_y + Math.Abs(textInfos[i].mRu.Y - textInfos[i].mLd.Y);
                    cha_x = cha_x + Math.Abs(textInfos[i].mRu.X - textInfos[i].mLd.X);
                    // A text counts as horizontal within 0.2 radians of 0 or pi, and as vertical
                    // within 0.2 of pi/2 or 3pi/2; other angles fall into neither count.
                    if (Math.Abs(textInfos[i].mRotAngle) < 0.2 || Math.Abs(textInfos[i].mRotAngle - Math.PI) < 0.2)
                    {
                        cha_rot0_num++;
                    }
                    else if (Math.Abs(textInfos[i].mRotAngle - Math.PI * 0.5) < 0.2 || Math.Abs(textInfos[i].mRotAngle - Math.PI * 1.5) < 0.2)
                    {
                        cha_rot90_num++;
                    }
                    mCountChar += textInfos[i].mContent.Length;
                    // Symbol and keyword hits are counted against the static libraries on
                    // ResolverFilterComm, summed over all texts.
                    mCountSymb += CountSymbLib(textInfos[i].mContent, ResolverFilterComm.mSymb_IncLib_NotROI);
                    mCountInfo += CountInfoLib(textInfos[i].mContent, ResolverFilterComm.mInfo_IncLib_NotROI);
                }
                //最小文字像素区将文字按行或列分类
                double cha_each = cha_y / tis_num;
                // The row search distance scales with the mean box height; heights of 2 and 4 give
                // a mean of 3, so the distance is 3 times the ratio.
                double searchDis = cha_each * ResolverFilterComm.mClassifyTextsByRow_DisRatio_NotROI;
                Dictionary<double,List<String>> textRNInfosDic = ClassifyTexts_ByRowOrCol(textInfos, searchDis, "Row");
                mRc = "Row";
                mCountCharInEachN = CountCharInEachN(textRNInfosDic);
                mCountNrc = textRNInfosDic.Keys.Count;
                // Column grouping is used if any row holds more characters than the row limit, or
                // if the share of vertical texts exceeds the column ratio limit.
                bool isChangeToCol = true;
                for (int i = 0; i < mCountCharInEachN.Count; i++)
                {
                    if (mCountCharInEachN[i] > ResolverFilterComm.mCharInRow_ManyChar_MaxCharLim_NotROI) 
                    {
                        isChangeToCol = false;
                        break; 
                    }
                }
                double rowInAll = (double)(cha_rot0_num) / tis_num;
                double colInAll = (double)(cha_rot90_num) / tis_num;
                if (!isChangeToCol || colInAll > ResolverFilterComm.mTextColInAll_MinRatioColLim_NotROI)
                {
                    // Columns use the mean box width with the same distance ratio, and the row
                    // results are overwritten.
                    double cha_each_x = cha_x / tis_num;
                    double searchDis_x = cha_each_x * ResolverFilterComm.mClassifyTextsByRow_DisRatio_NotROI;
                    Dictionary<double, List<String>> textRNInfosDic_col = ClassifyTexts_ByRowOrCol(textInfos,  searchDis_x, "Col");
                    mRc = "Col";
                    mCountCharInEachN = CountCharInEachN(textRNInfosDic_col);
                    mCountNrc = textRNInfosDic_col.Keys.Count;
                }
                // Only groups above the mid-character limit contribute; with groups of 2, 8 and 10
                // characters and a limit of 5, this sum is 18.
                int tmpCountCharInMidMany = 0;
                for (int i = 0; i < mCountCharInEachN.Count; i++)
                {
                    if (mCountCharInEachN[i] > ResolverFilterComm.mTextMidChar_MinCharLim_NotROI) { tmpCountCharInMidMany += mCountCharInEachN[i]; }
                }
                // Average characters per row or column, using whichever grouping was kept; the
                // example above gives 20 over 3 groups, about 6.67.
                mAvgCharInN = (double)mCountChar / mCountNrc;
                // Share of all characters that lie in mid or long groups; the example gives 18 of
                // 20, which is 0.9.
                mManyOrMidCharTextInBr_RatioChar = (double)(tmpCountCharInMidMany) / mCountChar;

            }
        }
    }
}
