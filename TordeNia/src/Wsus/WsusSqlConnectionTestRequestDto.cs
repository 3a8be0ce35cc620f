/*
 * Carries a WSUS SQL connection test request: a flag for using the system account plus a login and
 * password, set through the constructor or the properties.
 */
namespace TordeNia.Wsus
{
    public class WsusSqlConnectionTestRequestDto
    {
        public WsusSqlConnectionTestRequestDto()
        {
        }

        public WsusSqlConnectionTestRequestDto(bool useSystemAccount, string login, string password)
        {
            UseSystemAccount = useSystemAccount;
            Login = login;
            Password = password;
        }

        public bool UseSystemAccount { get; set; }
        public string Login { get; set; }
        public string Password { get; set; }
    }
}
