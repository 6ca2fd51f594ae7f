namespace ObbeRio.Model.Control
{
    /// <summary>
    /// The kind of control a ControlPair draws: a range (see Range) or a list of values.
    /// </summary>
    public enum EControlType
    {
        Single_Range = 0,
        Multi_Value = 1
    }
}
