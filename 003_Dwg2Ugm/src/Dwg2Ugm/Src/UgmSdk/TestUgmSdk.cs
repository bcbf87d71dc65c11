/*
 * Builds a sample UGM model in memory and saves it, calling the SDK in dependency order. AddLayer
 * and AddMaterial come first because every AddLine and AddCircle call takes the returned layer and
 * material. The two lines and the circle are then gathered into one list, which is passed to both
 * AddWall and AddMainWall before SaveUgm runs.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Dwg2Ugm.Src.UgmSdk
{
    public class TestUgmSdk
    {
        public static void Main(string[] args)
        {
            int index = 1;
            //生成图层ID
            string layerId = System.Guid.NewGuid().ToString("N");
            //生成ID
            Point point = new Point(id: "adsfags", new double[] { 1.3, 1.2, 0 });
            // 实例化UGM结构专有对象
            UGM mPlan = new UGM();
            // 调用新用增加ugm图层构造函数
            Layer layer = mPlan.AddLayer("a", "a_0", bcTag: "mainwall");
            // 调用新用增加颜色构造函数
            RenderMaterial renderMaterial = mPlan.AddMaterial(255, 0, 1,lineType: "straight");
            // 线条属性(包括和图层进行关联，颜色的获取，完成端点坐标对线条的添加
            Line line = mPlan.AddLine(layer, renderMaterial, new [] { 0.0, 100.0, 0.0 }, new [] { 100.0, 0.0, 0.0});
            //需要与临墙吸附的新墙
            Line line2 = mPlan.AddLine(layer, renderMaterial, new [] { 0.0, 100.1, 0.0 }, new [] { 105.0, 0.0, 0.0});
            Circle circle = mPlan.AddCircle(layer,renderMaterial, new []{100.0,100.0,0.0},10);
            AxisGrid axisGrid = mPlan.AddAxisGrid("A",0,1.1);
            List<UModel> uModelList = new List<UModel>() {line, line2, circle};
            Wall wall = mPlan.AddWall(uModelList);
            MainWall mainWall = mPlan.AddMainWall(uModelList);
            mPlan.SaveUgm();
        }
    }
}
