using Dwg2Ugm.Src.Rule;
using System.Collections.Generic;
using Gssoft.Gscad.DatabaseServices;

namespace Dwg2Ugm.Src.Comm
{
    /// <summary>
    /// Adds each element of one hash set to another; duplicates already present are left unchanged
    /// by HashSet.Add.
    /// </summary>
    public class HandleOnHashSet
    {
        /// <summary>
        /// 将 addFromThis 中的元素添加到 add2This 中
        /// </summary>
        /// <param name="add2This"></param>
        /// <param name="addFromThis"></param>
        public static void AddRange(HashSet<ObjectId> add2This, HashSet<ObjectId> addFromThis)
        {
            // Throws if either set is null; adding a set to itself is not allowed because it
            // changes the set while enumerating it.
            foreach (var item in addFromThis)
            {
                add2This.Add(item);
            }
        }

        /// <summary>
        /// 将 addFromThis 中的元素添加到 add2This 中
        /// </summary>
        /// <param name="add2This"></param>
        /// <param name="addFromThis"></param>
        public static void AddRange(HashSet<DesignRule> add2This, HashSet<DesignRule> addFromThis)
        {
            foreach (var item in addFromThis)
            {
                add2This.Add(item);
            }
        }

        /// <summary>
        /// 将 addFromThis 中的元素添加到 add2This 中
        /// </summary>
        /// <param name="add2This"></param>
        /// <param name="addFromThis"></param>
        public static void AddRange(HashSet<System.Guid> add2This, HashSet<System.Guid> addFromThis)
        {
            foreach (var item in addFromThis)
            {
                add2This.Add(item);
            }
        }

        /// <summary>
        /// 将 addFromThis 中的元素添加到 add2This 中
        /// </summary>
        /// <param name="add2This"></param>
        /// <param name="addFromThis"></param>
        public static void AddRange(HashSet<Entity> add2This, HashSet<Entity> addFromThis)
        {
            foreach (var item in addFromThis)
            {
                add2This.Add(item);
            }
        }
    }
}
