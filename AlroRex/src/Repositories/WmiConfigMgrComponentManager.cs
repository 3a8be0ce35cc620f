/*
 * Lists ConfigMgr site components over WMI and queries, stops, starts and restarts them through
 * methods of the SMSComponentManager class. Each public method first asks the base class for a
 * connected scope, then hands it to a protected overload that does the WMI work. Start and Stop
 * share ExecuteMethod, which returns the method's numeric Result; RestartComponent treats 0 as
 * success. RestartComponent chains Stop, polling through QueryComponent, Start and a second round
 * of polling, pausing in WaitForComponentStateChange between polls. The protected virtual members
 * let a subclass replace the WMI calls and the one-second sleep.
 */
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using PelbeFen;
using TordeNia.ConfigMgr;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Management;
using System.Threading;

namespace AlroRex.Repositories
{
    /// <summary>
    /// Lists and controls site components through the SMSComponentManager WMI class. When no
    /// connected scope is available, each public method logs a warning and returns a fallback: an
    /// empty list, FailedToQuery, or 1. No exception is thrown in that case.
    /// </summary>
    public class WmiConfigMgrComponentManager : BaseWmiRepository, IConfigMgrComponentRepository, IDisposable
    {
        private bool disposedValue;
        private readonly VelverenLogger _logger;
        /// <summary>
        /// Released by Dispose(bool) when disposing is true.
        /// </summary>
        private readonly CompositeDisposable _disposables = new CompositeDisposable();

        /// <summary>
        /// "DEFAULT" goes to the base constructor as is. The logger is named after the runtime
        /// type, so a subclass logs under its own name.
        /// </summary>
        public WmiConfigMgrComponentManager(ICoreSettingsService coreSettingsService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory)
            : base("DEFAULT", coreSettingsService, eventAggregator, loggerFactory)
        {
            _logger = loggerFactory.CreateInstance(GetType().Name);
        }

        public List<SmsComponent> GetComponents()
        {
            if (!TryGetConnectedScope(out ManagementScope wmiScope))
            {
                _logger.LogWarning("WMI Connection could not be established, cannot query for ConfigMgr components.");
                return new List<SmsComponent>();
            }

            var listComponents = new List<SmsComponent>();

            // Only the five properties read below are selected, and each returned row becomes one
            // SmsComponent.
            string queryString = "SELECT ComponentName, ComponentType, ControlsAccepted, ServerName, SiteCode FROM SMSComponent";

            var query = new ObjectQuery(queryString);

            var searcher = new ManagementObjectSearcher(wmiScope, query);


            var queryCollection = searcher.Get();

            // ComponentType is parsed from its text with Enum.Parse, and ControlsAccepted is
            // unboxed directly as uint. A row with an unparsable type, a null property or a
            // different numeric type throws here, and nothing in this method catches it, so the
            // whole listing ends.
            foreach (ManagementObject smsComponent in queryCollection)
            {
                var componentInfo = new SmsComponent(
                                                    smsComponent["ComponentName"].ToString(),
                                                    (Enums.SmsComponentType)Enum.Parse(typeof(Enums.SmsComponentType), smsComponent["ComponentType"].ToString()),
                                                    (uint)smsComponent["ControlsAccepted"],
                                                    smsComponent["ServerName"].ToString(),
                                                    smsComponent["SiteCode"].ToString());

                listComponents.Add(componentInfo);
            }

            return listComponents;
        }

        public Enums.SmsComponentState QueryComponent(SmsComponent smsComponent)
        {
            if (!TryGetConnectedScope(out ManagementScope wmiScope))
            {
                _logger.LogWarning("WMI Connection could not be established, cannot query for ConfigMgr component state.");
                return Enums.SmsComponentState.FailedToQuery;
            }

            return QueryComponent(wmiScope, smsComponent);
        }

        protected virtual Enums.SmsComponentState QueryComponent(ManagementScope wmiScope, SmsComponent smsComponent)
        {
            // FailedToQuery is the result whenever the invocation or the parsing of Result fails. Both
            // failures are logged here and not rethrown.
            var stateResult = Enums.SmsComponentState.FailedToQuery;

            const string METHODKEY = "Query";

            // A new ManagementClass and parameter object are built on every call, so each poll in
            // RestartComponent makes a fresh WMI invocation.
            var classWmi = new ManagementClass(wmiScope, new ManagementPath("SMSComponentManager"), null);

            ManagementBaseObject inParams = classWmi.GetMethodParameters(METHODKEY);

            inParams["ComponentName"] = smsComponent.ComponentName;

            inParams["ServerName"] = smsComponent.ServerName;

            // The enum is sent as its underlying number cast to uint.
            inParams["ComponentType"] = (uint)smsComponent.ComponentType;

            try
            {
                ManagementBaseObject outParams = classWmi.InvokeMethod(METHODKEY, inParams, null);

                try
                {
                    // Enum.Parse accepts numeric text even when it matches no named member; for
                    // example "3" parses whether or not 3 is defined. Only non-numeric text that
                    // is not a member name, or a missing Result, reaches the inner catch.
                    stateResult = (Enums.SmsComponentState)Enum.Parse(typeof(Enums.SmsComponentState), outParams["Result"].ToString());
                }
                catch (Exception ex)
                {
                    _logger.LogException($"while querying for component state. [Component: {smsComponent}]. Unknown component state: {outParams["Result"]}", ex);
                }
            }
            catch (Exception e)
            {
                _logger.LogException($"while querying for component state. [Component: {smsComponent}]", e);
            }

            return stateResult;
        }

        public int RestartComponent(SmsComponent smsComponent)
        {
            if (!TryGetConnectedScope(out ManagementScope wmiScope))
            {
                _logger.LogWarning("WMI Connection could not be established, cannot restart ConfigMgr component.");
                return 1;
            }

            // isRunning starts true so the first loop test passes; each loop ends as soon as a
            // poll changes either flag.
            var isRunning = true;
            var isStopped = false;

            var timeOutCounter = 0;
      

            // A Stop result other than 0 skips both waits, and the method returns 1.
            var methodResultCode = StopComponent(wmiScope, smsComponent);

            if (methodResultCode == 0)
            {
                // The counter runs from 0 to 120 inclusive, so the stop wait allows up to 121
                // polls, about two minutes at one second each. Polling ends early on Stopped, or
                // on any state other than Stopping.
                while (!isStopped && isRunning && timeOutCounter <= 120)
                {
                    // Example: the states Stopping, Stopping, Stopped end the loop after three
                    // polls, with isStopped true and the counter at 3. Any other state, such as
                    // FailedToQuery, ends the loop with both flags false, and Start is not
                    // attempted.
                    var statePerformed = QueryComponent(wmiScope, smsComponent);

                    isRunning = statePerformed == Enums.SmsComponentState.Stopping;

                    isStopped = statePerformed == Enums.SmsComponentState.Stopped;

                    timeOutCounter++;
                    WaitForComponentStateChange();
                }
                //Now start the service.
                if (isStopped)
                {
                    var resultCodeStored = StartComponent(wmiScope, smsComponent);

                    // If Stopped was seen only on one of the last polls, the counter is 120 or 121
                    // here. Start has still been invoked, but its wait is skipped and 1 is
                    // returned.
                    if (resultCodeStored == 0 && timeOutCounter < 120)
                    {
                        timeOutCounter = 0;
                        isRunning = true;
                        isStopped = false;
                        // The start wait allows up to 120 polls. Leaving this loop before the
                        // limit with any state other than Starting, including Stopped or
                        // FailedToQuery, leads to a return of 0.
                        while (!isStopped && isRunning && timeOutCounter < 120)
                        {
                            var statePerformed = QueryComponent(wmiScope, smsComponent);

                            // Polling continues only while the state is Starting.
                            isRunning = statePerformed == Enums.SmsComponentState.Starting;
                            isStopped = statePerformed == Enums.SmsComponentState.Stopped;

                            timeOutCounter++;
                            WaitForComponentStateChange();
                        }

                        // The counter reaches 120 only when every poll saw Starting, and that case
                        // is reported as a failed restart.
                        if (timeOutCounter < 120)
                        {
                            //Restart Succeeded
                            return 0;
                        }
                    }
                }
            }
            //Restart Failed
            return 1;
        }

        public int StartComponent(SmsComponent smsComponent)
        {
            if (!TryGetConnectedScope(out ManagementScope wmiScope))
            {
                _logger.LogWarning("WMI Connection could not be established, cannot execute Start on ConfigMgr component.");
                return 1;
            }

            return StartComponent(wmiScope, smsComponent);
        }

        public int StopComponent(SmsComponent smsComponent)
        {
            if (!TryGetConnectedScope(out ManagementScope wmiScope))
            {
                _logger.LogWarning("WMI Connection could not be established, cannot execute Stop on ConfigMgr component.");
                return 1;
            }

            return StopComponent(wmiScope, smsComponent);
        }

        protected virtual int StartComponent(ManagementScope wmiScope, SmsComponent smsComponent)
        {
            return ExecuteMethod(wmiScope, "Start", smsComponent);
        }

        protected virtual int StopComponent(ManagementScope wmiScope, SmsComponent smsComponent)
        {
            return ExecuteMethod(wmiScope, "Stop", smsComponent);
        }

        /// <summary>
        /// One-second pause between polls; it is virtual, so a subclass can replace it.
        /// </summary>
        protected virtual void WaitForComponentStateChange()
        {
            Thread.Sleep(1000);
        }

        /// <summary>
        /// Serves both Start and Stop: it calls the named SMSComponentManager method with the
        /// component's name, server and type, and returns its Result as an int. Unlike
        /// QueryComponent, this method does not catch an exception thrown by InvokeMethod, so that
        /// exception reaches the caller.
        /// </summary>
        private int ExecuteMethod(ManagementScope wmiScope, string methodName, SmsComponent smsComponent)
        {
            int methodResultCode = 1;

            var classWmi = new ManagementClass(wmiScope, new ManagementPath("SMSComponentManager"), null);

            ManagementBaseObject inParams = classWmi.GetMethodParameters(methodName);

            inParams["ComponentName"] = smsComponent.ComponentName;

            inParams["ServerName"] = smsComponent.ServerName;
            inParams["ComponentType"] = (uint)smsComponent.ComponentType;

            ManagementBaseObject outParams = classWmi.InvokeMethod(methodName, inParams, null);

            try
            {
                string methodResult = outParams["Result"].ToString();
                // A missing Result throws on ToString, and non-integer or out-of-range text such
                // as "4294967295" throws in int.Parse. In either case the catch logs the error and
                // the code stays at 1.
                methodResultCode = int.Parse(methodResult);
            }
            catch (Exception ex)
            {
                _logger.LogException($"while executing the method {methodName} [ReturnValue: {outParams["Result"]}]", ex);
            }

            return methodResultCode;
        }

        /// <summary>
        /// disposedValue makes a second call do nothing; the composite of disposables is released
        /// only when disposing is true.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (_disposables != null)
                        _disposables.Dispose();
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }
    }
}
