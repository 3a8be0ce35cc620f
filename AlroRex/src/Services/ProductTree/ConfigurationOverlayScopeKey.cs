using System;

namespace AlroRex.Services.ProductTree;

/// <summary>
/// Encodes and decodes the composite key a configuration overlay belongs to.
/// </summary>
/// <remarks>
/// The key is the product id and the configuration id, separated by <c>|</c>.
/// </remarks>
public static class ConfigurationOverlayScopeKey
{
    private const char Separator = '|';

    /// <summary>
    /// Builds the key an overlay is stored under.
    /// </summary>
    public static string Encode(Guid productId, Guid configId)
    {
        return $"{productId:D}{Separator}{configId:D}";
    }

    /// <summary>
    /// Reads the product and configuration a key refers to. Returns false for keys
    /// that do not name one.
    /// </summary>
    public static bool TryDecode(string scopeKey, out Guid productId, out Guid configId)
    {
        productId = Guid.Empty;
        configId = Guid.Empty;

        if (string.IsNullOrEmpty(scopeKey))
        {
            return false;
        }

        var parts = scopeKey.Split(Separator);
        if (parts.Length != 2)
        {
            return false;
        }

        return Guid.TryParse(parts[0], out productId)
            && Guid.TryParse(parts[1], out configId);
    }
}
