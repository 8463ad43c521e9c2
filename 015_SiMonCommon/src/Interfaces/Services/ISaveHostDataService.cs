using SiMon_Classes;
using SiMon_Common.Models;

namespace SiMon_Common.Interfaces.Services
{
    /// <summary>
    /// Contract for saving host data by DevOpsSaveType. Filtering keeps only types listed by
    /// GetSupportedSaveTypes, and transforming from Type skips any type that has no matching save
    /// type, so either result can hold fewer entries than its input, or none. The save methods
    /// report success as a bool.
    /// </summary>
    public interface ISaveHostDataService
    {
        /// <summary>
        /// Filters the given dictionary to only contain value pairs for supported save types.
        /// </summary>
        /// <param name="inputDictionary"></param>
        /// <returns></returns>
        Dictionary<DevOpsSaveType, int> FilterSupportedSaveTypes(Dictionary<DevOpsSaveType, int> inputDictionary);

        /// <summary>
        /// Gets list of the save types of the given content, for example, if content is a savable list of datakonfigs, it will return a list containing DevOpsSaveType.Datenpunkt only.
        /// </summary>
        /// <param name="content"></param>
        /// <returns>List containing available save types of the given savable content.</returns>
        List<DevOpsSaveType> GetSaveTypesForSavableContent(SavableContent content);

        /// <summary>
        /// Returns a list of supported save types for save host data.
        /// </summary>
        /// <returns></returns>
        List<DevOpsSaveType> GetSupportedSaveTypes();

        /// <summary>
        /// Matches the given <see cref="Type"/> to the corresponding <see cref="DevOpsSaveType"/>.
        /// </summary>
        /// <returns></returns>
        DevOpsSaveType MatchDevOpsTypesToSaveEnum(Type type);

        /// <summary>
        /// Transforms <see cref="Dictionary{Type, Int32}"/> into <see cref="Dictionary{DevOpsSaveType, Int32}"/> if possible, otherwise ignores the element.
        /// </summary>
        /// <param name="inputDictionary"></param>
        /// <returns></returns>
        Dictionary<DevOpsSaveType, int> TransformTypeToDevOpsType(Dictionary<Type, int> inputDictionary);

        /// <summary>
        /// Saves the given save selection.
        /// </summary>
        /// <param name="saveSelection"></param>
        /// <param name="args"></param>
        /// <param name="saveIOs"></param>
        /// <returns></returns>
        Task<bool> SaveSelection(List<DevOpsSaveType> saveSelection, SaveHostDataArguments args, bool saveIOs = false);

        /// <summary>
        /// Saves a specific list of datakonfigs.
        /// </summary>
        /// <param name="dksToSaveList"></param>
        /// <returns></returns>
        Task<bool> SaveSpecificListOfDataKonfigs(List<clsDataKonfig> dksToSaveList, SaveHostDataArguments args);
    }
}
