namespace ObbeRio.Model.Dashboards
{
    /// <summary>
    /// How the cards of a dashboard are placed. The dashboard settings post the number: 0 and 1
    /// are the flowing layouts (cards placed in order), FIXED keeps each card at its Top/Left and
    /// ROWCOL at its Row/Column.
    /// </summary>
    public enum DASHBOARD_LAYOUT
    {
        MASONRY_AUTO = 0,
        MASONRY = 1,
        FIXED = 2,
        ROWCOL = 3
    }
}
