/*
 * Computes a translation vector for each of two UGM JSON models, so that a pair of grid axes
 * shared by both models lands on the origin. Each model's Axis nodes are split by type into two
 * lists. The lists are sorted by coordinate and matched by name across the two models, and the
 * coordinates of the first match in each direction become the negated offsets. CalcAlignVecs
 * drives the steps: GetAxes2XYFromRoot collects the axes, CompareAxisCoor orders them and
 * GetValuesFromMinSameAxisNames matches them. When either direction has no shared axis, both
 * vectors are zero.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Encap4Pcta;

namespace Dwg2Ugm.Src.OperateUgm
{
    public class AlignUgmsCoor
    {
        /// <summary>
        /// Runs the JObject overload on two models read from fixed desktop paths; the resulting
        /// vectors stay in local variables.
        /// </summary>
        public static void CalcAlignVecs()
        {
            string architecture_FilePath = @"C:\Users\Administrator\Desktop\architecture.json";
            string structure_FilePath = @"C:\Users\Administrator\Desktop\structure.json";
            var firstRoot_JObj = JObject.Parse(File.ReadAllText(architecture_FilePath));
            var secondRoot_JObj = JObject.Parse(File.ReadAllText(structure_FilePath));
            Vector firstAlignVec = new Vector(0, 0, 0);
            Vector secondAlignVec = new Vector(0, 0, 0);
            //求在坐标系统一时，两个UGM模型的需平移矢量
            CalcAlignVecs(firstRoot_JObj, secondRoot_JObj, ref firstAlignVec, ref secondAlignVec);
        }
        /// <summary>
        /// Results come back through ref: firstAlignVec belongs to firstRoot_JObj and
        /// secondAlignVec to secondRoot_JObj. Sorting before matching makes the chosen match the
        /// one with the smallest coordinate in the first model.
        /// </summary>
        public static void CalcAlignVecs(JObject firstRoot_JObj, JObject secondRoot_JObj, ref Vector firstAlignVec, ref Vector secondAlignVec)
        {
            List<JObject> firstAxes2X = new List<JObject>();
            List<JObject> firstAxes2Y = new List<JObject>();

            List<JObject> secondAxes2X = new List<JObject>();
            List<JObject> secondAxes2Y = new List<JObject>();

            GetAxes2XYFromRoot(firstRoot_JObj, ref firstAxes2X, ref firstAxes2Y);
            GetAxes2XYFromRoot(secondRoot_JObj, ref secondAxes2X, ref secondAxes2Y);

            // A missing or non-numeric value on any axis makes the comparison throw during the
            // sort.
            firstAxes2X.Sort(CompareAxisCoor);//按轴线坐标大小排序，从小到大。
            firstAxes2Y.Sort(CompareAxisCoor);//按轴线坐标大小排序，从小到大。

            secondAxes2X.Sort(CompareAxisCoor);//按轴线坐标大小排序，从小到大。
            secondAxes2Y.Sort(CompareAxisCoor);//按轴线坐标大小排序，从小到大。

            var axes2XValues = GetValuesFromMinSameAxisNames(firstAxes2X, secondAxes2X);//根据轴线名称匹配，求出轴线坐标，为了让平移后的模型更接近
            var axes2YValues = GetValuesFromMinSameAxisNames(firstAxes2Y, secondAxes2Y);//根据轴线名称匹配，求出轴线坐标，为了让平移后的模型更接近

            // Each list holds [first model value, second model value]. Type-1 axes give the X
            // offset and type-0 axes give the Y offset. Example: a type-0 match at 3000 and 5000
            // and a type-1 match at 100 and 200 give (-100, -3000, 0) and (-200, -5000, 0).
            if (axes2XValues.Count == 2 && axes2YValues.Count == 2)
            {
                //为了让两个图的坐标抵消掉，看做两个图轴网的原点与绝对坐标原点重合，然后矫正轴网与绝对坐标系同位
                firstAlignVec = new Vector(-axes2YValues[0], -axes2XValues[0], 0);
                secondAlignVec = new Vector(-axes2YValues[1], -axes2XValues[1], 0);
            }
            else
            {
                // No shared axis in one direction, so neither model is moved.
                firstAlignVec = new Vector(0, 0, 0);
                secondAlignVec = new Vector(0, 0, 0);
            }
        }

        /// <summary>
        /// Keeps only nodes whose data has definition Axis. Type 0 goes to axes2X, type 1 to
        /// axes2Y, and other types are ignored. The type must parse as an integer, or int.Parse
        /// throws.
        /// </summary>
        public static void GetAxes2XYFromRoot(JObject root_JObj, ref List<JObject> axes2X, ref List<JObject> axes2Y)
        {
            List<JObject> tmp_Axes2X = new List<JObject>();
            List<JObject> tmp_Axes2Y = new List<JObject>();
            if (root_JObj != null && root_JObj.ContainsKey("elements"))
            {
                var mNodes_JObj = root_JObj["elements"] as JObject;
                if (mNodes_JObj.ContainsKey("nodes"))//UGM中有节点集
                {
                    var nodes_JArr = mNodes_JObj["nodes"] as JArray;
                    for (int i = 0; i < nodes_JArr.Count; i++)
                    {
                        var node_JObj = nodes_JArr[i] as JObject;
                        if (node_JObj != null && node_JObj.ContainsKey("data"))
                        {
                            var nodeData_JObj = node_JObj["data"] as JObject;
                            if (nodeData_JObj.ContainsKey("definition") && nodeData_JObj["definition"].ToString() == "Axis" && nodeData_JObj.ContainsKey("type"))
                            {
                                if (int.Parse(nodeData_JObj["type"].ToString()) == 0)//是00竖向轴
                                {
                                    tmp_Axes2X.Add(nodeData_JObj);
                                }
                                else if (int.Parse(nodeData_JObj["type"].ToString()) == 1)//是01横向轴
                                {
                                    tmp_Axes2Y.Add(nodeData_JObj);
                                }
                            }
                        }
                    }
                }
            }
            // The caller's lists are replaced only when both directions were found. Otherwise they
            // are left as passed in, which in CalcAlignVecs means empty and so leads to zero
            // vectors.
            if (tmp_Axes2X.Count != 0 && tmp_Axes2Y.Count != 0)
            {
                axes2X = tmp_Axes2X;
                axes2Y = tmp_Axes2Y;
            }
        }

        /// <summary>
        /// Scans pairs in list order and returns at the first name match, so the result holds
        /// either two values [first, second] or none. Names match when they are equal, or when both
        /// contain '-' and the text after the first '-' is equal; for example, '1-3' and '2-3' both
        /// match on '3'. Pairs missing a name or a value are skipped.
        /// </summary>
        public static List<double> GetValuesFromMinSameAxisNames(List<JObject> firstAxes, List<JObject> secondAxes)
        {
            List<double> axesValues = new List<double>();
            for (int i = 0; i < firstAxes.Count; i++)
            {
                for (int j = 0; j < secondAxes.Count; j++)
                {
                    if (firstAxes[i].ContainsKey("name") && firstAxes[i].ContainsKey("value")
                        && secondAxes[j].ContainsKey("name") && secondAxes[j].ContainsKey("value"))
                    {
                        string firstAxisName = firstAxes[i]["name"].ToString();
                        string secondAxisName = secondAxes[j]["name"].ToString();
                        if (firstAxisName != null && secondAxisName != null)
                        {
                            if (firstAxisName == secondAxisName)
                            {
                                axesValues.Add(double.Parse(firstAxes[i]["value"].ToString()));
                                axesValues.Add(double.Parse(secondAxes[j]["value"].ToString()));
                            }
                            else if (firstAxisName.Contains("-") && secondAxisName.Contains("-"))
                            {
                                string firstAxisSub_Name = firstAxisName.Substring(firstAxisName.IndexOf("-") + 1);
                                string secondAxisSub_Name = secondAxisName.Substring(secondAxisName.IndexOf("-") + 1);
                                if (firstAxisSub_Name == secondAxisSub_Name)
                                {
                                    axesValues.Add(double.Parse(firstAxes[i]["value"].ToString()));
                                    axesValues.Add(double.Parse(secondAxes[j]["value"].ToString()));
                                }
                            }
                            // Checked after every pair, so the search stops at the first match.
                            if (axesValues.Count == 2)
                            {
                                return axesValues;
                            }
                        }
                    }
                }
            }
            return axesValues;
        }
        /// <summary>
        /// Orders axis data ascending by its numeric value. Equal values give 0, which leaves their
        /// relative order to List.Sort.
        /// </summary>
        public static int CompareAxisCoor(JObject first_JObj, JObject second_JObj)
        {
            int result = 0;
            var first_data = double.Parse(first_JObj["value"].ToString());
            var second_data = double.Parse(second_JObj["value"].ToString());

            if (first_data < second_data)
            {
                result = -1;
            }
            if (first_data == second_data)
            {
                result = 0;
            }
            if (first_data > second_data)
            {
                result = 1;
            }
            return result;
        }
    }
}
