namespace ObbeRio.Model.Devices
{
    /// <summary>
    /// A device's place in its group, numbered as the server sends it (2 parent, 4 child).
    /// </summary>
    public enum EDeviceRelationship
    {
        NotSet = 0,
        Indeterminate = 1,
        ParentRoot = 2,
        Standalone = 3,
        Child = 4
    }
}
