/*
 * Turns a set of changed properties into display rows that compare two versions of an
 * IDevOpsChangeable object. Only properties carrying ShallowEqualPropertyAttribute are considered.
 * Each one becomes a row with its before and after text, or with a fixed hidden-value message when
 * text diffs are disabled for it. Rows keep the order of updatedProperties.
 */
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Models;
using System.Diagnostics;

namespace RenreNo.WPF.Business
{
    internal static class PropertyValueChangeHelper
    {
        internal static List<PropertyValueChangeItem> GetTextDiffProperties(List<System.Reflection.PropertyInfo> updatedProperties, IDevOpsChangeable beforeItem, IDevOpsChangeable afterItem)
        {
            List<PropertyValueChangeItem> result = new List<PropertyValueChangeItem>();

            foreach (var item in updatedProperties)
            {
                // Properties without the attribute are skipped silently and produce no row at all.
                if (Attribute.GetCustomAttribute(item, typeof(ShallowEqualPropertyAttribute)) is not ShallowEqualPropertyAttribute shallowProperty)
                    continue;

                var propertyType = item.PropertyType;
                var propertyName = item.Name;

                PropertyValueChangeItem textItem;

                try
                {
                    if (shallowProperty.EnableTextDiff)
                    {
                        var valueBefore = item.GetValue(beforeItem);
                        var valueAfter = item.GetValue(afterItem);

                        // A null property value stays null here rather than becoming an empty
                        // string, so the row can carry null on either side.
                        var valueBeforeS = valueBefore?.ToString();
                        var valueAfterS = valueAfter?.ToString();

                        textItem = new PropertyValueChangeItem(propertyName, valueBeforeS, valueAfterS);
                    }
                    else
                    {
                        textItem = new PropertyValueChangeItem(propertyName, "Value is hidden");
                    }
                }
                catch (Exception ex)
                {
                    // If a reflection getter throws, the error is traced and only that property is
                    // dropped; the remaining properties are still processed.
                    Trace.TraceError(ex.ToString());
                    continue;
                }

                result.Add(textItem);
            }

            return result;
        }
    }
}
