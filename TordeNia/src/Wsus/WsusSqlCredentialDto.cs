namespace TordeNia.Wsus;

/// <summary>
/// Credentials used to connect to a custom SQL database.
/// </summary>
public class WsusSqlCredentialDto
{
    /// <summary>
    /// Creates a new <see cref="WsusSqlCredentialDto"/>.
    /// </summary>
    /// <param name="login">Login for the SQL server.</param>
    /// <param name="password">Password for the SQL server.</param>
    public WsusSqlCredentialDto(string login, string password)
    {
        // Stored exactly as given, without validation. Both values are read-only afterwards, so
        // new credentials need a new instance.
        Login    = login;
        Password = password;
    }

    /// <summary>
    /// Gets the login for the SQL server.
    /// </summary>
    public string Login { get; }

    /// <summary>
    /// Gets the password for the SQL server.
    /// </summary>
    public string Password { get; }
}
