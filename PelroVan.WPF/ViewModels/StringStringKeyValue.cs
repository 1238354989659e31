using SQLite;

namespace PelroVan.WPF.ViewModels
{
    /// <summary>
    /// Das Model für die Datenbankobjekte
    /// </summary>
    public class StringStringKeyValue
    {

        /// <summary>
        /// Der PrimaryKey für SQLite
        /// </summary>
        [PrimaryKey]
        [AutoIncrement]
        public int ID { get; set; }
        /// <summary>
        /// Der Wert für das Datenbankobjekt
        /// </summary>
        public required string Value { get; set; }
        /// <summary>
        /// Der Key für das Datenbankobjekt
        /// </summary>
        public required string Key { get; set; }
    }
}
