using System.Collections.Generic;
using Gssoft.Gscad.Geometry;

namespace Dwg2Ugm.Src.MQTT
{
    /// <summary>
    /// One conversion task received over MQTT, as ResolverMainGenerator.ExplodeDwg2UgmSync_Aly
    /// takes it.
    /// </summary>
    public class DrawingTaskParam
    {
        public string mTimeStamp = "";                              // 任务标识（完成消息带回）
        public string mDwg_AlyPath = "";                            // 图纸在Oss上的对象名
        public List<Point3d> mRectUserInput = new List<Point3d>();  // 裁剪边界
        public string mRowId = "";                                  // 区域跟踪id
        public string mReqOrigin = "";                              // 请求发起方
        public string mReqSrc = "";                                 // 请求来源
        public string mDrawingType = "";                            // 图纸类型
    }
}
