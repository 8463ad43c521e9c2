/*
 * Plain data row for a startup statistic: numeric and untyped values, a description and a kind.
 */
namespace RenreNo.WPF.Models
{
    public class StartUpViewStat
    {
        public int IntValue { get; set; } = 0;
        public object Value { get; set; } = default!;
        public string Description { get; set; } = default!;
        public StartUpViewStatType StatType { get; set; }
    }
}
