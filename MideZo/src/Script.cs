namespace MideZo
{
    /// <summary>
    /// One numbered migration script: its id in the migration table and its SQL.
    /// </summary>
    public class Script
    {
        public int Id { get; set; }
        public string Sql { get; set; }
    }
}
