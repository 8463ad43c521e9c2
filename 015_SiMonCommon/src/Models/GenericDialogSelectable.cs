/*
 * Plain data holder for one dialog entry: text, an optional count, ID and date range, plus
 * optional time-value points.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using System;
using System.Collections.Generic;

namespace SiMon_Common.Models
{
    public class GenericDialogSelectable
       : ObservableObject
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public int? ItemCount { get; set; }
        public Guid? ID { get; set; }

        public DateTime? DateFrom { get; set; }
        public DateTime? DateTo { get; set; }

        /// <summary>
        /// Each tuple pairs a timestamp x with a value y; nothing here creates the list, so it
        /// starts null.
        /// </summary>
        public List<(DateTime x, double y)> ValueDisplayList { get; set; }
    }
}
