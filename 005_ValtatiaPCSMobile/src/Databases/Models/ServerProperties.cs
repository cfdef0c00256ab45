/*
 * Groups the server name, database name and login credentials for a database connection.
 */
namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ServerProperties
    {
        public string ServerName { get; set; }
        public string DatabaseName { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
    }
}
