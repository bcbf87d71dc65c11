/*
 * Defines a drawing classification rule and a process-wide set of such rules. A rule pairs a
 * selection type, a rule type and a building class tag with a pattern. Its ID is the MD5 of a text
 * built from those four values, so rules with equal content get equal IDs. DesignRuleCollection
 * keeps the rules in one static HashSet. Add screens new rules by ID and by a limit of one manual
 * rule per class tag, showing a message box when it refuses, while Find and Delete look rules up
 * by linear scan.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Rule;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Dwg2Ugm.Src.Rule
{
    /// <summary>
    /// Also serves as its own comparer; an instance made with the parameterless constructor is used
    /// only to supply Compare.
    /// </summary>
    public class DesignRule: IComparer<DesignRule>
    {  //json序列化后与上层对齐
        public enum SelectionType
        {//选择类型[总体，手动]
            Wildcard, Manual
        }
        public enum RuleType
        {//规则类型[图层名，块名，颜色，图元，文本，Hatch，引用实体]

            Layer, Block, Color, Primitive, Text, Hatch, ImpEntity
        }
        public enum BuildingClassTag
        {
            None = 0,
            MainWall = 1, DryWall = 2, Door = 3, Window = 4,
            Column = 5, Beam = 6, Floor = 7, 
            Ceiling = 8, Room = 9, Stair = 10, Elevator = 11,
        }
    
        /// <summary>
        /// Set from content by the four-argument constructor; the parameterless constructor leaves
        /// it null.
        /// </summary>
        public string mID { get; set; }//规则ID
        /// <summary>
        /// StringEnumConverter writes these enums to JSON by name rather than by number.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public SelectionType mSelectionType { get; set; }//选择类型
        [JsonConverter(typeof(StringEnumConverter))]
        public RuleType mRuleType {get;set;}//体系类型
        [JsonConverter(typeof(StringEnumConverter))]
        public BuildingClassTag mBuildingClassTag { get; set; }//建筑信息类型
        public string mPattern {get;set;}//匹配模式

        public DesignRule()
        {

        }
        public DesignRule(SelectionType _selectionType,RuleType _ruleType,
                          BuildingClassTag _buildingClassTag,string _pattern)
        {
            mSelectionType = _selectionType;
            mRuleType = _ruleType;
            mBuildingClassTag = _buildingClassTag;
            mPattern = _pattern;
            // Computed after the fields are set. The properties have public setters, so changing
            // one later leaves mID describing the old content.
            mID = CalcMD5FromContent(mSelectionType, mRuleType, mBuildingClassTag, mPattern);
        }

        /// <summary>
        /// Builds text such as
        /// "mSelectionType":"Manual","mRuleType":"Layer","mBuildingClassTag":"MainWall","mPattern":"..."
        /// and hashes it. Enum names, not numbers, go into the text, so renaming an enum member
        /// changes the IDs.
        /// </summary>
        public string CalcMD5FromContent(SelectionType _selectionType, RuleType _ruleType,
                                       BuildingClassTag _buildingClassTag, string _pattern)
        {
            string strMSelectionType = string.Format("\"mSelectionType\":\"{0}\"", _selectionType.ToString());
            string strMRuleType = string.Format("\"mRuleType\":\"{0}\"", _ruleType.ToString());
            string strMBuildingClassTag = string.Format("\"mBuildingClassTag\":\"{0}\"", _buildingClassTag.ToString());
            string strMPattern = string.Format("\"mPattern\":\"{0}\"", _pattern);
            string str4CalcMD5 = string.Format("{0},{1},{2},{3}", strMSelectionType, strMRuleType, strMBuildingClassTag, strMPattern);

            string strMD5 = MD5Calculator.CalcMD5(str4CalcMD5);

            return strMD5;
        }

        /// <summary>
        /// Orders by mID using String.Compare, which compares using the current culture.
        /// </summary>
        public int Compare(DesignRule x, DesignRule y)
        {
            var res4 = String.Compare(x.mID, y.mID);

            return res4;
        }

    }

    public class DesignRuleCollection
    {
        /// <summary>
        /// Recreates the set if the field is null; Add2DesignRules reads the field directly instead
        /// of this property.
        /// </summary>
        public static HashSet<DesignRule> DesignRules
        {//必须要有{}
            get
            {
                if (mDesignRules == null)
                {
                    mDesignRules = new HashSet<DesignRule>();
                }
                return mDesignRules;
            }
        }
        /// <summary>
        /// Returns a new list in ascending mID order; the set itself is not changed.
        /// </summary>
        public static List<DesignRule> SortRules(HashSet<DesignRule> rulesHashSetUnsorted)
        {
            var rulesListUnsorted = new List<DesignRule>();
            foreach (var rule in rulesHashSetUnsorted)
            {
                rulesListUnsorted.Add(rule);
            }
            // New DesignRule used only as the comparer.
            IComparer<DesignRule> sortByMIDAsc = new DesignRule();
            rulesListUnsorted.Sort(sortByMIDAsc);
            return rulesListUnsorted;
        }


        private static HashSet<DesignRule> mDesignRules = new HashSet<DesignRule>(); //全局的DesignRules集合

        public DesignRuleCollection()
        {

        }
        public static string  Add2DesignRules(DesignRule rule)
        {
            //增加时：1、判断是否已经存在；2、如果是，拒绝；3、否则加入
            string ruleId = Add(ref mDesignRules,rule);

            return ruleId;
        }

        /// <summary>
        /// Returns an empty string and adds nothing when a manual rule is not a Layer rule. Also
        /// adds nothing when there is an existing rule with the same ID, or an existing manual rule
        /// with the same class tag, and returns that rule's ID. Only when neither exists is the
        /// rule added and its own ID returned.
        /// </summary>
        public static string Add(ref HashSet<DesignRule> allRules,DesignRule rule)
        {
            string ruleId = "";
            if (rule.mSelectionType == DesignRule.SelectionType.Manual && rule.mRuleType != DesignRule.RuleType.Layer)
            {
                MessageBox.Show("The ruleType of manual rule is not Layer !", "Manual not Layer rule!");
            }
            else
            {
                foreach (var ruleEle in allRules)
                {
                    // Checked before the manual-tag rule, so an identical rule is returned without
                    // the duplicate-manual message.
                    if (rule.mID == ruleEle.mID)
                    {
                        ruleId = ruleEle.mID;
                        break;
                    }
                    if (
                            rule.mBuildingClassTag == ruleEle.mBuildingClassTag
                            && rule.mSelectionType == ruleEle.mSelectionType
                            && ruleEle.mSelectionType == DesignRule.SelectionType.Manual
                        )
                    {
                        ruleId = ruleEle.mID;
                        MessageBox.Show(string.Format("There has been a manual rule in buildingClass {0} !", rule.mBuildingClassTag.ToString()), "Duplicate manual rule!");
                        break;
                    }
                }
                if (ruleId == "")
                {
                    allRules.Add(rule);
                    ruleId = rule.mID;
                }
            }


            return ruleId;
        }

        /// <summary>
        /// Goes through HandleOnHashSet rather than Add, so Add's checks do not run on these rules.
        /// </summary>
        public static void AddRange(HashSet<DesignRule> rules)
        {
            HandleOnHashSet.AddRange(DesignRules, rules);
        }

        public static DesignRule Find(string id)
        {
            foreach (DesignRule rule in DesignRules)
            {
                if (rule.mID == id)
                {
                    return rule;
                }
            }
            return null;
        }

        /// <summary>
        /// Returning right after Remove ends the enumeration, so the loop never continues over the
        /// set after it has changed.
        /// </summary>
        public static DesignRule Delete(string ruleId)
        {
            foreach (DesignRule rule in DesignRules)
            {
                if (rule.mID == ruleId)
                {
                    DesignRules.Remove(rule);
                    return rule;
                }
            }
            return null;
        }
        /// <summary>
        /// Removes only the first rule found with this selection type and class tag.
        /// </summary>
        public static DesignRule Delete(DesignRule.SelectionType selectionType, DesignRule.BuildingClassTag buildingClassTag)
        {
            foreach (DesignRule rule in DesignRules)
            {
                if (rule.mSelectionType == selectionType && rule.mBuildingClassTag == buildingClassTag)
                {
                    DesignRules.Remove(rule);
                    return rule;
                }
            }
            return null;
        }

        /// <summary>
        /// IDs not in the set are passed over, since Delete then returns null.
        /// </summary>
        public static void DeleteRules(HashSet<string> ruleIds)
        {
            foreach (var ruleId in ruleIds)
            {
                Delete(ruleId);
            }
        }
    }
}
