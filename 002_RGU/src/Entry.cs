using System;

/// <summary>
/// Identifies a registry value by its key path and value name. Entries are ordered by key, then
/// by name, so that the values of one key stand together.
/// </summary>
struct Entry : IComparable<Entry>
{
    public string Key;
    public string Name;

    public int CompareTo(Entry other)
    {
        int result = string.CompareOrdinal(Key, other.Key);
        return result != 0 ? result : string.CompareOrdinal(Name, other.Name);
    }
}
