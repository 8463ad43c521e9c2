/*
 * Event data for a change to one or more clsDataKonfig objects, which can carry a new value and
 * its timestamp. HasUpdateValue tells handlers whether UpdateValue and UpdateTime were supplied.
 * Without them, UpdateValue stays null and UpdateTime stays at DateTime's default value.
 */
using SiMon_Classes;
using System;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class DatakonfigChangeEventArgs : DatakonfigEventArgs
    {
        public DatakonfigChangeEventArgs(clsDataKonfig dk)
            : base(dk)
        {
            this.HasUpdateValue = false;
        }

        public DatakonfigChangeEventArgs(List<clsDataKonfig> dks)
            : base(dks)
        {
            this.HasUpdateValue = false;
        }

        /// <summary>
        /// Single-item form that also takes a value. The base class wraps dk in a one-element list.
        /// </summary>
        public DatakonfigChangeEventArgs(clsDataKonfig dk, object updateValue, DateTime updateTime) 
            : base(dk)
        {
            this.UpdateValue = updateValue;
            this.UpdateTime = updateTime;
            this.HasUpdateValue = true;
        }

        /// <summary>
        /// Even when updateValue is null, HasUpdateValue is still true, so handlers must check the
        /// flag and not the value.
        /// </summary>
        public DatakonfigChangeEventArgs(List<clsDataKonfig> dks, object updateValue, DateTime updateTime) 
            : base(dks)
        {
            this.UpdateValue = updateValue;
            this.UpdateTime = updateTime;
            this.HasUpdateValue = true;
        }

        public bool HasUpdateValue { get; }

        public object UpdateValue { get; }
            
        public DateTime UpdateTime { get; }
    }
}
