/*
 * Recognises entities whose runtime class name starts with "IcDb" and sorts them by exact class
 * name: column, text, wall, opening, axis label or north symbol. GetImpRxClassName is the shared
 * test behind every static check here. IsTangent also accepts proxy entities whose original class
 * name contains "TDb" or "IcDb". DetectTangent4AutoRecog counts walls, columns and openings across
 * the database to decide on axis detection, and IfImpxContainsHatch explodes an entity to look for
 * hatches. An instance keeps a stack of class names that callers push and pop while walking nested
 * drawables.
 */
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.GraphicsInterface;
using Gssoft.Gscad.Runtime;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// 根据getworldgeom
    /// 和 onmesh
    /// 的不同解析方式，将解析过程中便利性质货类存放在这里
    /// </summary>
    public class ResolverImpx
    {
        //用于矫正Impx图元组操作过程中，获取被嵌套 的impx ent类型
        public Stack<string> mRxClassName_Stack;
        public ResolverImpx()
        {
            mRxClassName_Stack = new Stack<string>();
        }
        /// <summary>
        /// 只do,不redo，为了迭代嵌套便利性操作；基本都是只push，不pop，以至于形成一条顶部为原始impx ent的线性栈
        /// </summary>
        /// <param name="value"></param>
        public void PushRxClassName_RcnS(Drawable value)
        {
            // Pushes the runtime class name, not the object, so two drawables of the same class
            // look identical on the stack.
            string curRcn = value.GetRXClass().Name;
            mRxClassName_Stack.Push(curRcn);
        }
        public void PopRxClassName_RcnS(Drawable value)
        {
            string curRcn = value.GetRXClass().Name;
            // Pops only when the stack is non-empty and its top equals this drawable's class name;
            // any other call leaves the stack unchanged, so an unmatched pop is ignored.
            if (mRxClassName_Stack.Count != 0 && mRxClassName_Stack.Peek() == curRcn)
            {
                mRxClassName_Stack.Pop();
            }
        }

        /// <summary>
        /// 仅对涉及到的impx进行查建，其余一律pass，以impx为xx的内部explode不做响应，以impx为侧题，不会影响非impx的类的处理任务或响应任务
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool IfImpxMaybeTangentMainWall(Drawable value)
        {
            bool isImpxMaybeMainWall = false;
            string impRcn = GetImpRxClassName(value);
            // Only the exact class name IcDbColumn counts; other IcDb classes, walls included,
            // give false.
            if (impRcn != null && impRcn == "IcDbColumn")
            {
                isImpxMaybeMainWall = true;
            }
            return isImpxMaybeMainWall;
        }
        public static bool IfImpxIsTangentText(Drawable value)
        {
            bool isImpxText = false;
            string impRcn = GetImpRxClassName(value);
            // Both the single-line and the multi-line text class match.
            if (impRcn != null && (impRcn == "IcDbMText" || impRcn == "IcDbText"))
            {
                isImpxText = true;
            }
            return isImpxText;
        }
        /// <summary>
        /// 使用无名的impx MainWall时，标识类型为IcDbColumn时，其中含有"插乱"的hatch图
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool IfImpxContainsHatch(Drawable value)
        {
            bool isImpxCntHatch = false;
            // Only IcDb-prefixed entities are exploded; anything else returns false without
            // exploding.
            string impRcn = GetImpRxClassName(value);
            if (impRcn != null)
            {
                if (value as Entity is Entity impxEnt && impxEnt != null)
                {
                    DBObjectCollection objCol = new DBObjectCollection();
                    try
                    {
                        // Explode failures are ignored; an empty collection simply yields false.
                        // The exploded objects are disposed after the check.
                        impxEnt.Explode(objCol);
                    }
                    catch (System.Exception) { }
                    // Stops at the first Hatch found; the loop below still disposes every exploded
                    // object, hatch or not.
                    for (int i = 0; i < objCol.Count; i++)
                    {
                        if (objCol[i] as Hatch is Hatch hatch && hatch != null)
                        {
                            isImpxCntHatch = true;
                            break;
                        }
                    }
                    foreach (DBObject obj in objCol)
                    {
                        obj.Dispose();
                    }
                }
            }
            return isImpxCntHatch;
        }
        //仅扫描MS，DETAIL视情况屏蔽；Actually,DetailMS由一个MainMS和其贯穿其中的detail组件构成
        public static (int nWall, int nColumn, int nOpenning, bool detect4Axis) DetectTangent4AutoRecog(Database db)
        {
            int nWall = 0;
            int nColumn = 0;
            int nOpenning = 0;
            using (var trans = db.TransactionManager.StartTransaction())
            {
                // Read-only scan of every block table record, so layouts and block definitions are
                // counted along with model space.
                var bt = trans.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                foreach (var itBtr in bt)
                {
                    var btr = trans.GetObject(itBtr, OpenMode.ForRead) as BlockTableRecord;
                    foreach (var itEnt in btr)
                    {
                        // A non-entity object gives null here; GetImpRxClassName returns null for
                        // it, so it is skipped.
                        var ent = trans.GetObject(itEnt, OpenMode.ForRead) as Entity;
                        string impRcn = GetImpRxClassName(ent);
                        if (impRcn != null)
                        {
                            if (impRcn == "IcDbWall")
                            {
                                nWall++;
                            }
                            else if (impRcn == "IcDbColumn")
                            {
                                nColumn++;
                            }
                            else if (impRcn == "IcDbOpening")
                            {
                                nOpenning++;
                            }
                        }
                    }
                }
                // Nothing is written, so the transaction is aborted instead of committed.
                trans.Abort();
            }
            bool axisTag = false;
            // Axis detection turns on only when the total is more than 10; for example, 6 walls, 3
            // columns and 2 openings give 11 and true, while exactly 10 gives false.
            if (nWall + nColumn + nOpenning > 10)
            {
                axisTag = true;
            }
            return (nWall, nColumn, nOpenning, axisTag);
        }

        #region 自动识别
        /// <summary>
        /// 解析dwg-autocad中ObjectArx新类图元,即CADTools中的-GetImpxDrawableSub类
        /// 未考虑在thread中写过worldGeom直接返回；完全按照explode的体系来写worldline-maybe使用-后续API接入根据状态机的底部状态判断先放着
        /// </summary>
        /// <param name="drawable"></param>
        /// <returns></returns>
        public static bool IsTangent(Drawable drawable)
        {
            bool isTangent = false;
            string impRcn = GetImpRxClassName(drawable);
            // Any IcDb-prefixed class qualifies; otherwise only a proxy entity can qualify.
            if (impRcn != null)
            {
                isTangent = true;
            }
            else if (drawable is ProxyEntity proxyEntity && proxyEntity != null)
            {
                // Contains is a case-sensitive match anywhere in the original class name, not only
                // at its start.
                if (proxyEntity.OriginalClassName.Contains("TDb") || proxyEntity.OriginalClassName.Contains("IcDb"))
                    isTangent = true;
                else isTangent = false;
            }
            return isTangent;
        }
        public static string GetImpRxClassName(Drawable value)
        {
            // Returns the class name only when it begins with "IcDb" (case-sensitive); null input
            // or any other class yields null, which the callers treat as no match.
            string impRcn = null;
            if (value != null)
            {
                string drawableRcn = value.GetRXClass().Name;
                if (drawableRcn != null && drawableRcn.StartsWith("IcDb"))
                {
                    impRcn = drawableRcn;
                }
            }
            return impRcn;
        }
        public static string GetAxisRxClassName_Tangent(Drawable value)
        {
            string compRcn = null;
            if (value != null)
            {
                string impRn = GetImpRxClassName(value);
                // Returns IcDbAxisLabel for that class only, and null for everything else.
                if (impRn != null && impRn == "IcDbAxisLabel")
                {
                    compRcn = impRn;
                }
            }
            return compRcn;
        }
        public static string GetCompRxClassName_Tangent(Drawable value)
        {
            string compRcn = null;
            if (value != null)
            {
                string impRn = GetImpRxClassName(value);
                // Same pattern, matching only IcDbSymbNorthThumb.
                if (impRn != null && impRn == "IcDbSymbNorthThumb")
                {
                    compRcn = impRn;
                }
            }
            return compRcn;
        }
        #endregion
    }
}
