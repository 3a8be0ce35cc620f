/*
 * Saves a Configuration Manager application through its AppManWrapper and retries the save with a
 * Polly policy. Each attempt rebuilds the wrapper's result object with a new ApplicationFactory
 * before calling Put.
 */
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ApplicationManagement.MsiInstaller;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Polly;
using System;
using System.Text.Json;

namespace AlroRex.ConfigMgr
{
    public static class AppManWrapperExtensions
    {
        public static void PutWithRetry(this AppManWrapper appWrapper)
        {
            // Any exception whose exact type is not UnauthorizedAccessException gets 3 retries,
            // waiting 5, 10 and 15 seconds, so there are at most 4 attempts. The last failure is
            // rethrown to the caller.
            var policy = Policy.Handle<Exception>(ex => ex.GetType() != typeof(UnauthorizedAccessException))
                               .WaitAndRetry(3, count => TimeSpan.FromSeconds(5 * count));

            policy.Execute(() =>
            {
                // Recreate required base class properties and resave application.
                var appFactory = new ApplicationFactory();
                appFactory.PrepareResultObject(appWrapper);
                appWrapper.InnerResultObject.Put();
            });
        }
    }
}
