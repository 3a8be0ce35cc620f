/*
 * Exception whose message is supplied by the caller; upload URL renewal throws it to stop.
 */
using System;

namespace CyraTia
{
  public class AzureException : Exception
  {
    public AzureException(string message)
    {
      Message = message;
    }

    public override string Message { get; }
  }
}
