using Newtonsoft.Json;
using velveren.Logger;
using velveren.Logger.Extensions;

using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;

namespace AlroRex.Net
{
  /// <summary>
  ///   Permet de telecharger un fichier a partir d'un serveur FTP ou HTTP. Le transfert de donnes peut etre directe ou via
  ///   un proxy si celui-ci a ete configure.
  ///   Expose aussi un event qui permet de recuperer l'evolution de la progression du download.
  /// </summary>
  public class InternetProvider : IInternetProvider
  {
    #region -- Attributs -- 

    /// Taille du tampon en octets.
    private const int FTP_BUFFER_SIZE = 1024 * 2;

    // Timeout en millisecondes
    private readonly int _timeout;

    // UserAgent
    private readonly string _userAgent;
    private readonly IWebProxy _proxy;

    private readonly VelverenLogger _logger;

    #endregion -- Attributs --
    public InternetProvider(IWebProxy webProxy, string userAgent, int timeout, VelverenLogger logger=null)
    {
      _proxy = webProxy;
      _userAgent = userAgent;
      _timeout = timeout;
      _logger = logger;
    }
    public async Task DownloadFTPFile(Uri remoteFileUri, string destinationFilePath)
    {
      _logger?.LogInformation($"Starting FTP download with {(_proxy is null ? "no proxy" : "proxy enabled")} for: {remoteFileUri}");

      byte[] byteBuffer = new byte[FTP_BUFFER_SIZE];
      long totalBytesRead = 0;
      // Returns -1 when the size query fails; GetPercentage then yields a negative value that is
      // clamped to 0, so progress stays at 0 but the download still runs.
      long totalSize = GetFtpFileSize(remoteFileUri);

      FtpWebRequest ftp = (FtpWebRequest)WebRequest.Create(remoteFileUri);

      _ = ftp.Proxy = _proxy;

      _ = ftp.UseBinary = true;
      _ = ftp.UsePassive = true;
      _ = ftp.KeepAlive = true;
      _ = ftp.Timeout = _timeout;
      _ = ftp.Method = WebRequestMethods.Ftp.DownloadFile;

      using (FtpWebResponse ftpResponse = (FtpWebResponse)ftp.GetResponse()) // Recupere F le fichier. Si le fichier n'existe pas, une exception est levee
      using (Stream ftpStream = ftpResponse.GetResponseStream()) // Recupere un stream pour parcourir F
      using (FileStream localFileStream = new FileStream(destinationFilePath, FileMode.Create)) // Cree en local un fichier de meme nom que F mais vide
      {
        // The first chunk is written inside the loop but reported only after the second read, so
        // progress lags by one buffer; a zero-length file raises no progress event at all.
        int bytesRead = await ftpStream.ReadAsync(byteBuffer, 0, FTP_BUFFER_SIZE);
        totalBytesRead += bytesRead;

        // Tant que le transfert n'est pas total
        while (bytesRead > 0)
        {
          // Ecriture dans le fichier F
          await localFileStream.WriteAsync(byteBuffer, 0, bytesRead);

          // Lecture de buffer suivant
          bytesRead = await ftpStream.ReadAsync(byteBuffer, 0, FTP_BUFFER_SIZE);
          totalBytesRead += bytesRead;
          // Fires once per 2 KB buffer, e.g. a 10 MB file raises about 5,000 events, so handlers
          // must stay cheap.
          OnFtpDownloadProgress(GetPercentage(totalBytesRead, totalSize));
        }

        // Retour au calleur
        OnFtpDownloadCompleted();
      }
    }
    /// <summary>
    ///  Retrieve the file from the specified source and save it to the specified destination.
    /// </summary>
    /// <param name="payload"></param>
    /// <param name="destinationFilePath"></param>
    /// <returns></returns>
    public async Task<DownloadResult> DownloadHttpFile(PayloadFile payload, string destinationFilePath)
    {
      var result = new DownloadResult();

      using (var webClt = new WebClientExtension(_timeout, _logger))
      {
        // Runs before the first request so the TLS setup applies to this source and proxy before
        // the connection is opened.
        NetUtil.PrepareTlsForDownload(payload.Source, _proxy, _logger);
        webClt.Proxy = _proxy;

        // abonnement a 2 events utiles
        webClt.DownloadProgressChanged += HttpDownloadProgressChanged;
        webClt.DownloadFileCompleted += HttpDownloadFileCompleted;

        // ajout header pour fonctionner avec SourceForge
        webClt.Headers.Add(HttpRequestHeader.UserAgent, _userAgent);

        if (payload.AdditionalDownloadHeaders != null && payload.AdditionalDownloadHeaders.Any())
        {
          foreach (var item in payload.AdditionalDownloadHeaders)
          {
            _logger?.LogDebug($"Setting header [{item.Key}]");
            // Set rather than Add, so a payload header replaces an earlier one of the same name,
            // including the User-Agent added above.
            webClt.Headers.Set(item.Key, item.Value);
          }
        }

        await webClt.DownloadFileTaskAsync(payload.Source, destinationFilePath);

        // Read after the await, when the client has followed every redirect; an empty value means
        // the source was served directly.
        if (!string.IsNullOrEmpty(webClt.RedirectedUri))
        {
          result.IsRedirected = true;
          result.RedirectedURL = webClt.RedirectedUri;
        }

      }

      return result;
    }
    public long GetFtpFileSize(Uri remoteFileUri)
    {
      try
      {
        FtpWebRequest ftp = (FtpWebRequest)WebRequest.Create(remoteFileUri);

        _ = ftp.Proxy = _proxy;

        _ = ftp.UseBinary = true;
        _ = ftp.UsePassive = true;
        _ = ftp.KeepAlive = true;
        _ = ftp.Timeout = _timeout;
        _ = ftp.Method = WebRequestMethods.Ftp.GetFileSize;

        // ContentLength here carries the size returned by the FTP SIZE command, not an HTTP
        // header.
        using (FtpWebResponse response = (FtpWebResponse)ftp.GetResponse())
          return response.ContentLength;
      }
      catch (Exception ex)
      {
        _logger?.LogException("while getting FTP file length", ex, "");
      }

      return -1;
    }
    // Calcul le pourcentage atteint
    private int GetPercentage(long bytesReadSoFar, long totalBytes)
    {
      int pct = 0;
      try
      {
        // A totalBytes of 0 throws DivideByZeroException, which is swallowed so pct stays 0.
        // Example: 512 of 2048 bytes gives 51200 / 2048 = 25.
        pct = (int)(bytesReadSoFar * 100 / totalBytes);
      }
      catch (Exception)
      {
        // Nothing todo
      }

      // Clamps to 0..100, which covers the -1 size from GetFtpFileSize and any read past the
      // announced size.
      return Math.Min(Math.Max(pct, 0), 100);
    }


    #region -- Methodes priv.

    private void HttpDownloadFileCompleted(object sender, AsyncCompletedEventArgs e)
    {
      OnHttpDownloadCompleted(e);
    }

    private void HttpDownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
    {
      OnHttpDownloadProgress(e);
    }

    #endregion -- Methodes priv.

    #region Events

    public event EventHandler<int> OnFTPDownloadProgressEventHandler;

    public event EventHandler OnFtpDownloadCompletedEventHandler;

    protected virtual void OnFtpDownloadProgress(int progressPercentage)
    {
      OnFTPDownloadProgressEventHandler?.Invoke(this, progressPercentage);
    }

    protected virtual void OnFtpDownloadCompleted()
    {
      OnFtpDownloadCompletedEventHandler?.Invoke(this, new EventArgs());
    }

    public event EventHandler<DownloadProgressChangedEventArgs> OnHttpDownloadProgressEventHandler;

    public event EventHandler<AsyncCompletedEventArgs> OnHttpDownloadCompletedEventHandler;

    protected virtual void OnHttpDownloadProgress(DownloadProgressChangedEventArgs e)
    {
      OnHttpDownloadProgressEventHandler?.Invoke(this, e);
    }

    protected virtual void OnHttpDownloadCompleted(AsyncCompletedEventArgs e)
    {
      OnHttpDownloadCompletedEventHandler?.Invoke(this, e);
    }

    #endregion Events
  }
}
