using System;

namespace CalteVan.Services;

/// <summary>
/// A shown progress dialog; disposing the scope closes the dialog it opened.
/// </summary>
public interface IProgressScope : IDisposable
{
}
