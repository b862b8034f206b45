namespace NR800Utility
{
    /// <summary>
    /// New = a port appeared, Update = a new name for a known id, Remove = a port went away.
    /// </summary>
    public enum EDeviceInfoChangedType
    {
        New,
        Update,
        Remove,
    }

    public delegate void RefreshDeviceInfoEventHandler(EDeviceInfoChangedType type, string id, string name);
}
