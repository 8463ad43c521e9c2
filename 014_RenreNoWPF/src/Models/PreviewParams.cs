/*
 * Read-only bundle of preview settings, all set once in the constructor. The names list is stored
 * by reference, so later changes to the caller's list show through GeneratedNames.
 */
using System.Collections.Generic;

namespace RenreNo.WPF.Models
{
    public class PreviewParams
    {
        public List<string> GeneratedNames { get; }
        public string FormatString { get; }
        public int StartingIndex { get; }
        public int NumberOfInstances { get; }
        public bool SetAllMacrosActive { get; }

        public PreviewParams(
            List<string> generatedNames,
            string formatString,
            int startingIndex,
            int numberOfInstances,
            bool setAllMacrosActive)
        {
            GeneratedNames = generatedNames;
            FormatString = formatString;
            StartingIndex = startingIndex;
            NumberOfInstances = numberOfInstances;
            SetAllMacrosActive = setAllMacrosActive;
        }
    }
}
