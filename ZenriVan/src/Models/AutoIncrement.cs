/*
 * Abstract base that gives derived models an integer Id mapped to the "id" column.
 */
using System.ComponentModel.DataAnnotations.Schema;

namespace ZenriVan.Models
{
    public abstract class AutoIncrement
    {
        [Column("id")] public int Id { get; set; }
    }
}
