namespace ObbeRio.Model.Events
{
    /// <summary>
    /// An event as a dashboard card names it: its id and name.
    /// </summary>
    public class HsEvent
    {
        public int Id { get; }

        public string Name { get; }

        public HsEvent(string name, int id)
        {
            Name = name;
            Id = id;
        }

        public override string ToString() => Name;
    }
}
