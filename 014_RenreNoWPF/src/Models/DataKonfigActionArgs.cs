/*
 * Pairs a data configuration with the action to apply to it; both are fixed at construction.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Models
{
    class DataKonfigActionArgs
    {
        internal clsDataKonfig DataKonfig { get; }
        internal DataKonfigActionType ActionType { get; }

        public DataKonfigActionArgs(clsDataKonfig dataKonfig, DataKonfigActionType actionType)
        {
            DataKonfig = dataKonfig;
            ActionType = actionType;
        }
    }
}
