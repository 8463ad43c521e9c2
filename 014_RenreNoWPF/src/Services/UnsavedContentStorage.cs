/*
 * Keeps pending, unsaved edits of items in memory, in six stores, one per supported value type:
 * string, bool, Dictionary<int, string>, clsSchemaXAML, clsMacroVorlage and UserTyp. Each store
 * maps an item to its edited keys, and each key to a Storage wrapper around the value.
 * StoreUnsavedContent picks the store from the runtime type of the value and sets the item's
 * HasUnsavedChanges flag. The readers, RevertUnsavedContent and HasUnsavedChange pick the store
 * from the type argument TValueType instead, so an edit stored as "abc" is only found again with
 * TValueType string. Once an item has no keys left in a store, RevertUnsavedContent also drops the
 * item's entry there, and the HasUnsavedChanges overloads count those entries.
 */
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using System;
using System.Collections.Generic;
using System.Linq;
using static SiMon_Classes.clsUser;

namespace RenreNo.WPF.Services;

public class UnsavedContentStorage : IUnsavedContentStorage
{
    /// <summary>
    /// Returns the stored edit for key on the item, or defaultValue in these cases: TValueType has
    /// no store, the item or key has no entry, the stored value is null, or the lookup or
    /// conversion throws. Example: after StoreUnsavedContent("abc", item, "Name"),
    /// GetUnsavedContent&lt;string&gt;(item, "Name", "x") gives "abc" and
    /// GetUnsavedContent&lt;string&gt;(item, "Other", "x") gives "x".
    /// </summary>
    public TValueType GetUnsavedContent<TValueType>(IDevOpsChangeable saveableObject, string key, TValueType defaultValue = default)
    {
        try
        {
            // The case guards compare the type argument itself, so only an exact match selects a
            // store; object or a base type as TValueType falls through to default and yields
            // defaultValue.
            var dataType = typeof(TValueType);
            switch (dataType)
            {
                case Type t when t is null:
                    break;
                case Type stringTyp when typeof(TValueType) == typeof(string):
                    // A null item or key makes TryGetValue throw ArgumentNullException, which the
                    // catch below turns into defaultValue.
                    if (_UnsavedStringStorages.TryGetValue(saveableObject, out var dictTypString))
                    {
                        if (dictTypString.TryGetValue(key, out var storage))
                        {
                            var res = storage.GetValue();
                            // A stored null string counts as no edit here, so the caller gets
                            // defaultValue rather than null.
                            if (res is null) break;
                            return (TValueType)Convert.ChangeType(res, typeof(TValueType));
                        }
                    }
                    break;
                case Type boolTyp when typeof(TValueType) == typeof(bool):
                    if (_UnsavedBoolStorages.TryGetValue(saveableObject, out var dictTypBool))
                    {
                        if (dictTypBool.TryGetValue(key, out var boolStorage))
                        {
                            var boolRes = boolStorage.GetValue();
                            // The bool branch has no null test: a stored bool is converted and
                            // returned as found.
                            return (TValueType)Convert.ChangeType(boolRes, typeof(TValueType));
                        }
                    }
                    break;
                case Type DicOfIntStringTyp when typeof(TValueType) == typeof(Dictionary<int, string>):
                    if (_UnsavedDicOfIntStringStorages.TryGetValue(saveableObject, out var dictTypDicOfIntString))
                    {
                        if (dictTypDicOfIntString.TryGetValue(key, out var dicOfIntStringStorage))
                        {
                            var dicRes = dicOfIntStringStorage.GetValue();
                            if (dicRes is null) break;
                            // Dictionary<int, string> is not IConvertible, so Convert.ChangeType
                            // hands the object back when its runtime type is exactly the requested
                            // type and throws InvalidCastException otherwise; the catch then
                            // yields defaultValue.
                            return (TValueType)Convert.ChangeType(dicRes, typeof(TValueType));
                        }
                    }
                    break;
                case Type clsSchemaXAMLTyp when typeof(TValueType) == typeof(clsSchemaXAML):
                    if (_UnsavedClsSchemaXAMLStorages.TryGetValue(saveableObject, out var dictTypschemaXAML))
                    {
                        if (dictTypschemaXAML.TryGetValue(key, out var schemaXAMLStorage))
                        {
                            var schemaXAMLStorageRes = schemaXAMLStorage.GetValue();
                            if (schemaXAMLStorageRes is null) break;
                            return (TValueType)Convert.ChangeType(schemaXAMLStorageRes, typeof(TValueType));
                        }
                    }
                    break;
                case Type typ when typeof(TValueType) == typeof(clsMacroVorlage):
                    if (_UnsavedClsMacroVorlageStorages.TryGetValue(saveableObject, out var dictTypMacroVorlage))
                    {
                        if (dictTypMacroVorlage.TryGetValue(key, out var macroVorlageStorage))
                        {
                            var macroVorlageStorageRes = macroVorlageStorage.GetValue();
                            if (macroVorlageStorageRes is null) break;
                            return (TValueType)Convert.ChangeType(macroVorlageStorageRes, typeof(TValueType));
                        }
                    }
                    break;
                case Type typ when typeof(TValueType) == typeof(clsUser.UserTyp):
                    if (_UnsavedUserTypStorages.TryGetValue(saveableObject, out var dictTypUserTyp))
                    {
                        if (dictTypUserTyp.TryGetValue(key, out var userTypStorage))
                        {
                            var userTypRes = userTypStorage.GetValue();
                            return (TValueType)Convert.ChangeType(userTypRes, typeof(TValueType));
                        }
                    }
                    break;
                default:
                    break;
            }
        }
        catch
        {
            // Any exception in lookup or conversion ends in defaultValue, so callers cannot tell a
            // failure from a missing edit.
            return defaultValue;
        }
        return defaultValue;
    }

    /// <summary>
    /// Lists every item that has an edit under key in the store chosen by TValueType, in the outer
    /// dictionary's enumeration order. Items whose edits are only under other keys or in other
    /// stores are left out.
    /// </summary>
    public List<TSaveableObject> GetUnsavedItems<TValueType, TSaveableObject>(string key) where TSaveableObject : IDevOpsChangeable
    {
        try
        {
            var dataType = typeof(TValueType);
            switch (dataType)
            {
                case Type t when t is null:
                    break;
                case Type stringTyp when typeof(TValueType) == typeof(string):
                    // Each matching item is cast to TSaveableObject. If any of them is of another
                    // type, the cast throws, and the catch returns an empty list for the whole
                    // call, not only for that item.
                    var stringKeys = _UnsavedStringStorages.Where(x => x.Value.Keys.Contains(key)).ToList().ConvertAll(x => (TSaveableObject)x.Key);
                    return stringKeys;
                case Type boolTyp when typeof(TValueType) == typeof(bool):
                    var boolKeys = _UnsavedBoolStorages.Where(x => x.Value.Keys.Contains(key)).ToList().ConvertAll(x => (TSaveableObject)x.Key);
                    return boolKeys;
                case Type DicOfIntStringTyp when typeof(TValueType) == typeof(Dictionary<int, string>):
                    var dicOfIntStringKeys = _UnsavedDicOfIntStringStorages.Where(x => x.Value.Keys.Contains(key)).ToList().ConvertAll(x => (TSaveableObject)x.Key);
                    return dicOfIntStringKeys;
                case Type clsSchemaXAMLTyp when typeof(TValueType) == typeof(clsSchemaXAML):
                    var schemaXAMLKeys = _UnsavedClsSchemaXAMLStorages.Where(x => x.Value.Keys.Contains(key)).ToList().ConvertAll(x => (TSaveableObject)x.Key);
                    return schemaXAMLKeys;
                case Type clsMacroVorlageTyp when typeof(TValueType) == typeof(clsMacroVorlage):
                    var macroVorlageKeys = _UnsavedClsMacroVorlageStorages.Where(x => x.Value.Keys.Contains(key)).ToList().ConvertAll(x => (TSaveableObject)x.Key);
                    return macroVorlageKeys;
                case Type typ when typeof(TValueType) == typeof(clsUser.UserTyp):
                    var userTypKeys = _UnsavedUserTypStorages.Where(x => x.Value.Keys.Contains(key)).ToList().ConvertAll(x => (TSaveableObject)x.Key);
                    return userTypKeys;
                default:
                    break;
            }
        }
        catch
        {
            return [];
        }
        // An unsupported TValueType also gets a new empty list, so it looks the same as having no
        // matches.
        return [];
    }

    /// <summary>
    /// Runs the same lookup as GetUnsavedContent but reports success. It returns true only when a
    /// value was found and converted; for string and the class types that value must also be
    /// non-null. The out parameter receives the value on true and default(TValueType) on false,
    /// never a caller-given fallback.
    /// </summary>
    public bool TryGetUnsavedContent<TValueType>(IDevOpsChangeable saveableObject, string key, out TValueType defaultValue)
    {
        try
        {
            var dataType = typeof(TValueType);
            switch (dataType)
            {
                case Type t when t is null:
                    break;
                case Type stringTyp when typeof(TValueType) == typeof(string):
                    if (_UnsavedStringStorages.TryGetValue(saveableObject, out var dictTypString))
                    {
                        if (dictTypString.TryGetValue(key, out var storage))
                        {
                            var res = storage.GetValue();
                            if (res is null) break;
                            defaultValue = (TValueType)Convert.ChangeType(res, typeof(TValueType));
                            return true;
                        }
                    }
                    break;
                case Type boolTyp when typeof(TValueType) == typeof(bool):
                    if (_UnsavedBoolStorages.TryGetValue(saveableObject, out var dictTypBool))
                    {
                        if (dictTypBool.TryGetValue(key, out var boolStorage))
                        {
                            var boolRes = boolStorage.GetValue();
                            // As in GetUnsavedContent, a stored bool is returned with true without
                            // a null test.
                            defaultValue = (TValueType)Convert.ChangeType(boolRes, typeof(TValueType));
                            return true;
                        }
                    }
                    break;
                case Type DicOfIntStringTyp when typeof(TValueType) == typeof(Dictionary<int, string>):
                    if (_UnsavedDicOfIntStringStorages.TryGetValue(saveableObject, out var dictTypDicOfIntString))
                    {
                        if (dictTypDicOfIntString.TryGetValue(key, out var dicOfIntStringStorage))
                        {
                            var dicRes = dicOfIntStringStorage.GetValue();
                            if (dicRes is null) break;
                            defaultValue = (TValueType)Convert.ChangeType(dicRes, typeof(TValueType));
                            return true;
                        }
                    }
                    break;
                case Type clsSchemaXAMLTyp when typeof(TValueType) == typeof(clsSchemaXAML):
                    if (_UnsavedClsSchemaXAMLStorages.TryGetValue(saveableObject, out var dictTypschemaXAML))
                    {
                        if (dictTypschemaXAML.TryGetValue(key, out var schemaXAMLStorage))
                        {
                            var schemaXAMLStorageRes = schemaXAMLStorage.GetValue();
                            if (schemaXAMLStorageRes is null) break;
                            defaultValue = (TValueType)Convert.ChangeType(schemaXAMLStorageRes, typeof(TValueType));
                            return true;
                        }
                    }
                    break;
                case Type typ when typeof(TValueType) == typeof(clsMacroVorlage):
                    if (_UnsavedClsMacroVorlageStorages.TryGetValue(saveableObject, out var dictTypMacroVorlage))
                    {
                        if (dictTypMacroVorlage.TryGetValue(key, out var macroVorlageStorage))
                        {
                            var macroVorlageStorageRes = macroVorlageStorage.GetValue();
                            if (macroVorlageStorageRes is null) break;
                            defaultValue = (TValueType)Convert.ChangeType(macroVorlageStorageRes, typeof(TValueType));
                            return true;
                        }
                    }
                    break;
                case Type typ when typeof(TValueType) == typeof(clsUser.UserTyp):
                    if (_UnsavedUserTypStorages.TryGetValue(saveableObject, out var dictTypuserTyp))
                    {
                        if (dictTypuserTyp.TryGetValue(key, out var userTypStorage))
                        {
                            var userTypRes = userTypStorage.GetValue();
                            defaultValue = (TValueType)Convert.ChangeType(userTypRes, typeof(TValueType));
                            return true;
                        }
                    }
                    break;
                default:
                    break;
            }
        }
        catch
        {
            // An exception, for example from a null item or key or a failed conversion, is
            // reported as false, like a missing edit.
            defaultValue = default;
            return false;
        }
        defaultValue = default;
        return false;
    }

    /// <summary>
    /// Keeps the edit of one key in the store for TValueType, replacing an earlier edit of that key,
    /// and flags the item as having unsaved changes. Returns false for a null item or a value type
    /// no store exists for.
    /// </summary>
    public bool StoreUnsavedContent<TValueType, TSaveableObject>(TValueType value, TSaveableObject saveableObject, string key)
        where TSaveableObject : ISavable, IDevOpsChangeable
    {
        // A null item returns false before any store is touched, so no flag is set.
        if (saveableObject is null) return false;
        // Dispatch is on the runtime type of value, so StoreUnsavedContent<object, T>("abc", ...)
        // still lands in the string store, and type patterns also match derived types. A null
        // value of any TValueType other than string, or a value of an unlisted type, reaches the
        // discard arm and returns false without storing.
        var stored = value switch
        {
            string stringValue => Store(_UnsavedStringStorages, saveableObject, key, stringValue, x => new StringStorage(x)),
            bool boolValue => Store(_UnsavedBoolStorages, saveableObject, key, boolValue, x => new BoolStorage(x)),
            Dictionary<int, string> dicValue => Store(_UnsavedDicOfIntStringStorages, saveableObject, key, dicValue, x => new DicOfIntStringStorage(x)),
            clsSchemaXAML schemaValue => Store(_UnsavedClsSchemaXAMLStorages, saveableObject, key, schemaValue, x => new ClsSchemaXAMLStorage(x)),
            clsMacroVorlage templateValue => Store(_UnsavedClsMacroVorlageStorages, saveableObject, key, templateValue, x => new ClsMacroVorlageStorage(x)),
            UserTyp userTypValue => Store(_UnsavedUserTypStorages, saveableObject, key, userTypValue, x => new UserTypStorage(x)),
            // a null string is kept as "no edit" in the string store, as GetUnsavedContent reads it
            null when typeof(TValueType) == typeof(string) => Store<string, StringStorage>(_UnsavedStringStorages, saveableObject, key, null!, x => new StringStorage(x)),
            _ => false,
        };
        // Only a successful store sets the flag. Within this class, only RevertUnsavedContent with
        // removeUnsavedChangesFlag true sets it back to false.
        if (stored) saveableObject.HasUnsavedChanges = true;
        return stored;
    }

    /// <summary>
    /// Creates the item's inner dictionary on first use, then either updates the key's existing
    /// wrapper through SetValue or adds a new one built by create. Example: storing "abc" and then
    /// "xyz" under "Name" for one item keeps a single StringStorage, whose value becomes "xyz". It
    /// always returns true; a null key throws ArgumentNullException from the inner dictionary, and
    /// nothing here catches it.
    /// </summary>
    private static bool Store<TValue, TStorage>(Dictionary<IDevOpsChangeable, Dictionary<string, TStorage>> storages, IDevOpsChangeable item, string key, TValue value, Func<TValue, TStorage> create)
        where TStorage : Storage<TValue>
    {
        if (!storages.TryGetValue(item, out var storage))
        {
            storage = [];
            storages[item] = storage;
        }

        // Reusing the wrapper keeps one Storage object per key across repeated edits instead of
        // replacing it.
        if (storage.TryGetValue(key, out var existing))
            existing.SetValue(value);
        else
            storage[key] = create(value);
        return true;
    }

    /// <summary>
    /// Drops the pending edit for one key in the store for TValueType. The item's own entry in the
    /// outer dictionary is removed as well once its last key is removed.
    /// </summary>
    public void RevertUnsavedContent<TSaveableObject, TValueType>(TSaveableObject item, string key, bool removeUnsavedChangesFlag = false)
        where TSaveableObject : ISavable, IDevOpsChangeable
    {
        // A null item returns at once. A null key throws from Remove below, since this method has
        // no try block.
        if (item is null) return;
        var dataType = typeof(TValueType);
        switch (dataType)
        {
            case Type t when t is null:
                break;
            case Type stringTyp when typeof(TValueType) == typeof(string):
                if (_UnsavedStringStorages.TryGetValue(item, out var dictTypString))
                {
                    // Removing a key that has no edit is a no-op, but the next two steps still
                    // run, so the flag can be cleared even when this key held nothing.
                    dictTypString.Remove(key);
                    // Dropping the emptied inner dictionary keeps the outer ContainsKey and Count
                    // checks of HasUnsavedChanges true only for items with real pending edits.
                    if (dictTypString.Count == 0) _UnsavedStringStorages.Remove(item);
                    // The flag is cleared only when the item had an entry in this type's store,
                    // and even if the item still holds edits under other keys or in other stores.
                    if (removeUnsavedChangesFlag) item.HasUnsavedChanges = false;
                }
                break;
            case Type boolTyp when typeof(TValueType) == typeof(bool):
                if (_UnsavedBoolStorages.TryGetValue(item, out var dictTypBool))
                {
                    dictTypBool.Remove(key);
                    if (dictTypBool.Count == 0) _UnsavedBoolStorages.Remove(item);
                    if (removeUnsavedChangesFlag) item.HasUnsavedChanges = false;
                }
                break;
            case Type DicOfIntStringTyp when typeof(TValueType) == typeof(Dictionary<int, string>):
                if (_UnsavedDicOfIntStringStorages.TryGetValue(item, out var dictTypDicOfIntString))
                {
                    dictTypDicOfIntString.Remove(key);
                    if (dictTypDicOfIntString.Count == 0) _UnsavedDicOfIntStringStorages.Remove(item);
                    if (removeUnsavedChangesFlag) item.HasUnsavedChanges = false;
                }
                break;
            case Type clsSchemaXAMLTyp when typeof(TValueType) == typeof(clsSchemaXAML):
                if (_UnsavedClsSchemaXAMLStorages.TryGetValue(item, out var dictTypSchemaXAML))
                {
                    dictTypSchemaXAML.Remove(key);
                    if (dictTypSchemaXAML.Count == 0) _UnsavedClsSchemaXAMLStorages.Remove(item);
                    if (removeUnsavedChangesFlag) item.HasUnsavedChanges = false;
                }
                break;
            case Type typ when typeof(TValueType) == typeof(clsMacroVorlage):
                if (_UnsavedClsMacroVorlageStorages.TryGetValue(item, out var dictTypMacroVorlage))
                {
                    dictTypMacroVorlage.Remove(key);
                    if (dictTypMacroVorlage.Count == 0) _UnsavedClsMacroVorlageStorages.Remove(item);
                    if (removeUnsavedChangesFlag) item.HasUnsavedChanges = false;
                }
                break;
            case Type typ when typeof(TValueType) == typeof(UserTyp):
                if (_UnsavedUserTypStorages.TryGetValue(item, out var dictTypUserTyped))
                {
                    dictTypUserTyped.Remove(key);
                    if (dictTypUserTyped.Count == 0) _UnsavedUserTypStorages.Remove(item);
                    if (removeUnsavedChangesFlag) item.HasUnsavedChanges = false;
                }
                break;
            default:
                break;
        }
    }

    /// <summary>
    /// Checks whether the store chosen by TValueType holds an edit under key for the item. The
    /// parameter's type is written with its namespace because the first type parameter is named
    /// IDevOpsChangeable and hides the interface name inside this method.
    /// </summary>
    public bool HasUnsavedChange<IDevOpsChangeable, TValueType>(SiMon_Classes.IDevOpsChangeable changeableObject, string key)
    {
        try
        {
            // A null item, or a key that is null, empty or only white space, is reported as false
            // without any lookup, even if such a key was stored.
            if (changeableObject is null || string.IsNullOrWhiteSpace(key)) return false;

            var dataType = typeof(TValueType);
            switch (dataType)
            {
                case Type t when t is null:
                    break;
                case Type typ when typeof(TValueType) == typeof(string):
                    if (_UnsavedStringStorages.TryGetValue(changeableObject, out var dictTypString))
                    {
                        if (dictTypString.ContainsKey(key)) return true;
                    }
                    break;
                case Type typ when typeof(TValueType) == typeof(bool):
                    if (_UnsavedBoolStorages.TryGetValue(changeableObject, out var dictTypBool))
                    {
                        if (dictTypBool.ContainsKey(key)) return true;
                    }
                    break;
                case Type typ when typeof(TValueType) == typeof(Dictionary<int, string>):
                    if (_UnsavedDicOfIntStringStorages.TryGetValue(changeableObject, out var dictTypDicOfIntString))
                    {
                        if (dictTypDicOfIntString.ContainsKey(key)) return true;
                    }
                    break;
                case Type clsSchemaXAMLTyp when typeof(TValueType) == typeof(clsSchemaXAML):
                    if (_UnsavedClsSchemaXAMLStorages.TryGetValue(changeableObject, out var dictTypSchemaXAML))
                    {
                        if (dictTypSchemaXAML.ContainsKey(key)) return true;
                    }
                    break;
                case Type clsMacroVorlageTyp when typeof(TValueType) == typeof(clsMacroVorlage):
                    if (_UnsavedClsMacroVorlageStorages.TryGetValue(changeableObject, out var dictTypMacroVorlage))
                    {
                        if (dictTypMacroVorlage.ContainsKey(key)) return true;
                    }
                    break;
                case Type typ when typeof(TValueType) == typeof(clsUser.UserTyp):
                    if (_UnsavedUserTypStorages.TryGetValue(changeableObject, out var dictTypUserTyp))
                    {
                        if (dictTypUserTyp.ContainsKey(key)) return true;
                    }
                    break;
                default:
                    break;
            }
        }
        catch
        {
            return false;
        }
        return false;
    }

    /// <summary>
    /// True as soon as the item has an entry in any store. A revert of the item's last key in a
    /// store removes that entry, so that store then no longer counts.
    /// </summary>
    public bool HasUnsavedChanges<IDevOpsChangeable>(SiMon_Classes.IDevOpsChangeable changeableObject)
    {
        // A null item makes ContainsKey throw ArgumentNullException, as this overload has no try
        // block. Example: an item with a single pending bool edit returns true at the second
        // check.
        if (_UnsavedStringStorages.ContainsKey(changeableObject)) return true;
        if (_UnsavedBoolStorages.ContainsKey(changeableObject)) return true;
        if (_UnsavedDicOfIntStringStorages.ContainsKey(changeableObject)) return true;
        if (_UnsavedClsSchemaXAMLStorages.ContainsKey(changeableObject)) return true;
        if (_UnsavedClsMacroVorlageStorages.ContainsKey(changeableObject)) return true;
        if (_UnsavedUserTypStorages.ContainsKey(changeableObject)) return true;
        return false;
    }

    /// <summary>
    /// True when any store holds an entry for any item.
    /// </summary>
    public bool HasUnsavedChanges()
    {
        // Store only adds an inner dictionary together with its first key, and a revert removes it
        // once it is empty. So a Count above zero means at least one pending edit exists.
        if (_UnsavedStringStorages.Count > 0) return true;
        if (_UnsavedBoolStorages.Count > 0) return true;
        if (_UnsavedDicOfIntStringStorages.Count > 0) return true;
        if (_UnsavedClsSchemaXAMLStorages.Count > 0) return true;
        if (_UnsavedClsMacroVorlageStorages.Count > 0) return true;
        if (_UnsavedUserTypStorages.Count > 0) return true;
        return false;
    }
    private readonly Dictionary<IDevOpsChangeable, Dictionary<string, StringStorage>> _UnsavedStringStorages = [];  // IDevOpsChangeable, string key, string value
    private readonly Dictionary<IDevOpsChangeable, Dictionary<string, BoolStorage>> _UnsavedBoolStorages = [];  // IDevOpsChangeable, string key, bool value

    private readonly Dictionary<IDevOpsChangeable, Dictionary<string, DicOfIntStringStorage>> _UnsavedDicOfIntStringStorages = [];  // IDevOpsChangeable, string key, Dictionary<int, string>

    /// <summary>
    /// Holds pending clsSchemaXAML edits, one inner dictionary per item, keyed by the edited key.
    /// </summary>
    private readonly Dictionary<IDevOpsChangeable, Dictionary<string, ClsSchemaXAMLStorage>> _UnsavedClsSchemaXAMLStorages = [];

    /// <summary>
    /// Holds pending clsMacroVorlage edits in the same item-then-key layout.
    /// </summary>
    private readonly Dictionary<IDevOpsChangeable, Dictionary<string, ClsMacroVorlageStorage>> _UnsavedClsMacroVorlageStorages = [];

    /// <summary>
    /// Holds pending UserTyp edits, each wrapped in the UserTypStorage below.
    /// </summary>
    private readonly Dictionary<IDevOpsChangeable, Dictionary<string, UserTypStorage>> _UnsavedUserTypStorages = [];
}

/// <summary>
/// Storage wrapper for UserTyp values. The constructor only passes the value to the Storage base,
/// and the stores read it with GetValue and update it with SetValue.
/// </summary>
public class UserTypStorage : Storage<SiMon_Classes.clsUser.UserTyp>
{
    public UserTypStorage(clsUser.UserTyp value) : base(value)
    {
    }
}
