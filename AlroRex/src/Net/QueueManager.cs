/*
 * Spreads download jobs over three FileRetriever workers. Each worker has its own FileDownloader
 * and InternetProvider, but all share one DownloadCacheCoordinator, cache manager and local
 * content manager. The constructor starts each retriever's monitoring on a thread-pool task. Add
 * registers a job by Id and hands it to the least-loaded retriever; RemoveDownloadJob unregisters
 * the job and signals it. Dispose stops and disposes the retrievers.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using AlroRex.Net;

namespace AlroRex.Net
{
  internal class QueueManager: IDisposable
  {
    private readonly VelverenLogger _logger;
    /// <summary>
    /// Serialises Add and RemoveDownloadJob, so registering and assigning a job happen as one step.
    /// </summary>
    private object _locker = new object();
    private ConcurrentDictionary<Guid, DownloadJob> _processingJobs = new ConcurrentDictionary<Guid, DownloadJob>();
    private List<FileRetriever> _fileRetrievers = new List<FileRetriever>();
    private List<Task> _fileRetrieverTasks = new List<Task>();

    internal QueueManager(ILocalContentManager localContentMgr, IFileCacheManager fileCacheMgr, System.Net.IWebProxy webProxy, string userAgent, int timeout,
      ILoggerFactory loggerFactory=null)
    {
      _logger = loggerFactory?.CreateInstance(nameof(QueueManager));
      // One coordinator shared by all three retrievers.
      DownloadCacheCoordinator dwCoord = new DownloadCacheCoordinator();

      for (int i=0; i<3; i++)
      {
        // Each InternetProvider receives the QueueManager's own logger.
        FileDownloader fileDownloader = new FileDownloader(new InternetProvider(webProxy,userAgent, timeout, _logger), loggerFactory);

        FileRetriever fileRetriever = new FileRetriever(fileDownloader, this, fileCacheMgr, localContentMgr, dwCoord, loggerFactory);
        _fileRetrievers.Add(fileRetriever);
        // fileRetriever is declared inside the loop, so each task's closure captures its own
        // retriever.
        _fileRetrieverTasks.Add(Task.Run(() => { fileRetriever.StartMonitoring(); }));

      }

    }
    internal void Add(DownloadJob downloadJob)
    {
      lock (_locker)
      {
        // A job whose Id is already registered is logged, and it is neither assigned nor
        // signalled.
        if (_processingJobs.TryAdd(downloadJob.Id, downloadJob))
        {
          AssignDownloadJob(downloadJob);
        }
        else
        {
          _logger?.LogError("Unable to add the download Job to the processing queue.");
        }
      }
    }

    private void AssignDownloadJob(DownloadJob downloadJob)
    {
      if (_fileRetrievers.Count > 0)
      {
        try
        {
          // Picks a retriever whose JobCount equals the minimum, taking the first on a tie. For
          // example, counts 2, 0, 1 select the second retriever; counts 1, 1, 3 select the first.
          FileRetriever retriever = _fileRetrievers
            .Where(fr => fr.JobCount == _fileRetrievers.Min(x => x.JobCount))
            .FirstOrDefault();  
          if (retriever == null)
          {
            _logger?.LogWarning("Unable to determine which FileRetriever has the fewer jobs in its queue. Assigning to the first one.");
            retriever = _fileRetrievers[0];
          }
          retriever.AddJob(downloadJob);
          
        }
        catch (System.Exception ex)
        {
          _logger?.LogException("while assigning a downloadJob to a FileRetriever", ex);
          // The job is marked failed with Cause Other, unregistered, and signalled, so it ends
          // instead of staying in the queue.
          downloadJob.Result.IsSuccessful = false;
          downloadJob.Result.Cause = DownloadResult.Causes.Other;
          downloadJob.Result.ErrorMessage = $"The download job could not be queued: {ex.Message}";
          _processingJobs.TryRemove(downloadJob.Id, out DownloadJob removedJob);
          downloadJob.Signal();
          
        }
      }
      else
      {
        // In this branch the job stays in _processingJobs and is not signalled.
        _logger?.LogError("There is no FileRetriever declared in the queue manager.");
      }
    }

    internal void RemoveDownloadJob(DownloadJob downloadJob)

    {
      // This log line dereferences PayloadFile.DestinationFile and Source, so both must be set.
      _logger?.LogInformation($"Removing download job {downloadJob.Id} [{downloadJob.PayloadFile.DestinationFile.Name}] : ({downloadJob.PayloadFile.Source.AbsoluteUri}) from the processing queue.");
      lock (_locker)
      {
        _processingJobs.TryRemove(downloadJob.Id, out DownloadJob removedJob);
        // The signal comes after removal and inside the lock, so the job is already unregistered
        // when it is signalled.
        downloadJob.Signal();
      }
    }

    public void Dispose()
    {
      try
      {
        // An exception from one retriever ends the loop for the rest, and it is swallowed.
        foreach (var retriever in _fileRetrievers)
        {
          retriever.StopMonitoring();
          retriever.Dispose();
        }
      }
      catch (Exception)
      { }
    }
  }
}
