/*
 * Declares a store for edits that are not yet saved, keyed by a changeable object plus a string
 * key such as the constants in UnsavedStorageKeys. Values are generic, so each key can hold its
 * own type. Callers store values, read them with a fallback default or try-get, check for pending
 * changes per key, per object or globally, and revert them.
 */
using System.Collections.Generic;
using SiMon_Classes;

namespace RenreNo.WPF.Interfaces.Services
{
    public interface IUnsavedContentStorage
    {
        public TValueType GetUnsavedContent<TValueType>(IDevOpsChangeable saveableObject, string key, TValueType defaultValue = default);
        List<TSaveableObject> GetUnsavedItems<TValueType, TSaveableObject>(string key) where TSaveableObject : IDevOpsChangeable;
        /// <summary>
        /// The generic parameter named IDevOpsChangeable hides the interface of the same name
        /// inside this signature, which is why the argument's type is written with its full
        /// namespace.
        /// </summary>
        bool HasUnsavedChange<IDevOpsChangeable, TValueType>(SiMon_Classes.IDevOpsChangeable changeableObject, string key);
        bool HasUnsavedChanges<IDevOpsChangeable>(SiMon_Classes.IDevOpsChangeable changeableObject);
        bool HasUnsavedChanges();
        void RevertUnsavedContent<TSaveableObject, TValueType>(TSaveableObject item, string key, bool removeUnsavedChangesFlag = false) where TSaveableObject : ISavable, IDevOpsChangeable;
        bool StoreUnsavedContent<TValueType, TSaveableObject>(TValueType value, TSaveableObject saveableObject, string key) where TSaveableObject : ISavable, IDevOpsChangeable;
        /// <summary>
        /// The out argument holds the stored edit when the method returns true, else default.
        /// </summary>
        public bool TryGetUnsavedContent<TValueType>(IDevOpsChangeable saveableObject, string key, out TValueType defaultValue);
    }
}
