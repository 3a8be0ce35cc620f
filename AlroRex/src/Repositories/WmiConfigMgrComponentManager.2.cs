/*
 * Lists ConfigMgr site components over WMI and starts, stops, restarts and queries them through
 * methods of the SMSComponentManager class. Every public operation first calls the base class's
 * EnsureWmiConnection and, when no connection exists, logs a warning and returns an empty list,
 * Unknown, or 1. Start and Stop share one invocation helper that parses the method's Result into
 * an integer, which RestartComponent treats as success only when it is 0. A restart stops the
 * component, polls its state once a second until it has stopped, then starts it and polls again,
 * blocking the calling thread throughout.
 */
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TordeNia.ConfigMgr;
using System;
using System.Collections.Generic;
using System.Management;
using TorriLor;
using velveren.Logger;
using velveren.Logger.Extensions;
using PelbeFen;
using System.Threading;

namespace AlroRex.Repositories
{
    public class WmiConfigMgrComponentManager : BaseWmiRepository, IConfigMgrComponentRepository, IDisposable
    {
        /// <summary>
        /// Makes repeated Dispose calls do nothing after the first.
        /// </summary>
        private bool disposedValue;
        private readonly VelverenLogger _logger;
        private readonly CompositeDisposable _disposables = new CompositeDisposable();

        /// <summary>
        /// The logger is named after the runtime type, so a subclass logs under its own name.
        /// </summary>
        public WmiConfigMgrComponentManager(ICoreSettingsService coreSettingsService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory) : base("DEFAULT", coreSettingsService, eventAggregator, loggerFactory)
        {
            _logger = loggerFactory.CreateInstance(this.GetType().Name);
        }

        public List<SmsComponent> GetComponents()
        {
            if (!EnsureWmiConnection())
            {
                _logger.LogWarning($"WMI Connection could not be established, cannot query for ConfigMgr components.");
                return new List<SmsComponent>();
            }
            List<SmsComponent> components = new List<SmsComponent>();
            // Only these five properties are selected, and each one is read when a component is
            // built below.
            var queryStr = "SELECT ComponentName, ComponentType, ControlsAccepted, ServerName, SiteCode FROM SMSComponent";
            
            ManagementObjectSearcher executor = new ManagementObjectSearcher(_scope, new ObjectQuery(queryStr));
            ManagementObjectCollection resultSet = executor.Get();

            foreach (ManagementObject mo in resultSet)
            {
                // Enum.Parse accepts the numeric text WMI returns, so "1" maps to the member whose
                // value is 1. The (uint) unbox needs the property to hold a boxed uint.
                SmsComponent component = new SmsComponent(
                    mo["ComponentName"].ToString(),
                    (Enums.SmsComponentType)Enum.Parse(typeof(Enums.SmsComponentType), mo["ComponentType"].ToString()),
                    (uint)mo["ControlsAccepted"],
                    mo["ServerName"].ToString(),
                    mo["SiteCode"].ToString()
                    );
                components.Add(component);
            }
            return components;
        }

        public Enums.SmsComponentState QueryComponent(SmsComponent smsComponent)
        {
            if (!EnsureWmiConnection())
            {
                _logger.LogWarning($"WMI Connection could not be established, cannot query for ConfigMgr component state.");
                return Enums.SmsComponentState.Unknown;
            }

            // Unknown is what the caller receives when invoking Query or reading its Result fails.
            Enums.SmsComponentState state = Enums.SmsComponentState.Unknown;

            var methodName = "Query";
            ManagementClass classInstance = new ManagementClass(_scope, new ManagementPath("SMSComponentManager"), null);
            ManagementBaseObject inParams = classInstance.GetMethodParameters(methodName);
            inParams["ComponentName"] = smsComponent.ComponentName;
            inParams["ServerName"] = smsComponent.ServerName;
            inParams["ComponentType"] = (uint)smsComponent.ComponentType;

            try
            {
                // The outer catch covers a failed invocation. The inner catch covers a Result that
                // is missing or cannot be parsed, and logs the raw value.
                ManagementBaseObject outParams = classInstance.InvokeMethod(methodName, inParams, null);
                try
                {
                    state = (Enums.SmsComponentState)Enum.Parse(typeof(Enums.SmsComponentState), outParams["Result"].ToString());
                }
                catch (Exception ex)
                {
                    _logger.LogException($"while querying for component state. [Component: {smsComponent}]. Unknown component state: {outParams["Result"]}", ex);
                }
            }
            catch (Exception ex)
            {
                _logger.LogException($"while querying for component state. [Component: {smsComponent}]", ex);
            }
            return state;
        }

        public int RestartComponent(SmsComponent smsComponent)
        {
            if (!EnsureWmiConnection())
            {
                _logger.LogWarning($"WMI Connection could not be established, cannot restart ConfigMgr component.");
                return 1;
            }

            // hasState means the component is still in a transitional state, isStopped ends the
            // wait on success, and totalWaitTimeSec counts polls of about one second each.
            bool hasState = true;
            bool isStopped = false;
            int totalWaitTimeSec = 0;

            // Polling begins only when Stop reported 0.
            int stopResult = StopComponent(smsComponent);
            if (stopResult == 0)
            {
                // For example, the states Stopping, Stopping, Stopped end the loop after three
                // queries, with totalWaitTimeSec at 3. A state other than Restarting, Stopping or
                // Stopped, such as Running, clears hasState and leaves isStopped false, which
                // leads to returning 1.
                while (!isStopped && hasState && totalWaitTimeSec <= 120)
                {
                    Enums.SmsComponentState componentState = QueryComponent(smsComponent);

                    //Begin and End states are transient states, so repeatedly query the state until it's no longer in one of these states
                    hasState = componentState == Enums.SmsComponentState.Restarting || componentState == Enums.SmsComponentState.Stopping;
                    isStopped = componentState == Enums.SmsComponentState.Stopped;
                    totalWaitTimeSec++;
                    Thread.Sleep(1000);
                }

                // Only a component that reached Stopped is started again; any other state
                // reports failure.
                if (isStopped)
                {
                    int startResult = StartComponent(smsComponent);
                    // Start is attempted only after a stop that took fewer than 120 polls, for
                    // example 3 < 120.
                    if (startResult == 0 && totalWaitTimeSec < 120)
                    {
                        // The counters are reset so the start phase gets its own budget of up to
                        // 120 polls.
                        totalWaitTimeSec = 0;
                        hasState = true;
                        isStopped = false;

                        // This loop keeps polling while the state is Starting or Loading.
                        while (!isStopped && hasState && totalWaitTimeSec < 120)
                        {
                            Enums.SmsComponentState componentState = QueryComponent(smsComponent);

                            //Begin and End states are transient states, so repeatedly query the state until it's no longer in one of these states
                            hasState = componentState == Enums.SmsComponentState.Starting || componentState == Enums.SmsComponentState.Loading;
                            isStopped = componentState == Enums.SmsComponentState.Stopped;
                            totalWaitTimeSec++;
                            Thread.Sleep(1000);
                        }

                        // The restart reports success when the start-phase loop ended before 120
                        // polls.
                        if(totalWaitTimeSec < 120)
                        {
                            return 0;
                        }

                    }

                }
            }
            // Reached when Stop or Start returned nonzero, the component never reached Stopped, or
            // a phase ran out of polls.
            return 1;
        }
        public int StartComponent(SmsComponent smsComponent)
        {
            return ExecuteMethod("Start", smsComponent);
        }

        public int StopComponent(SmsComponent smsComponent)
        {
            return ExecuteMethod("Stop", smsComponent);
        }

        private int ExecuteMethod(string methodName, SmsComponent smsComponent)
        {
            if (!EnsureWmiConnection())
            {
                _logger.LogWarning($"WMI Connection could not be established, cannot execute {methodName} on ConfigMgr component.");
                return 1;
            }

            // Stays 1 when Result cannot be read as an integer.
            int returnValue = 1;
            ManagementClass classInstance = new ManagementClass(_scope, new ManagementPath("SMSComponentManager"), null);
            ManagementBaseObject inParams = classInstance.GetMethodParameters(methodName);
            inParams["ComponentName"] = smsComponent.ComponentName;
            inParams["ServerName"] = smsComponent.ServerName;
            inParams["ComponentType"] = (uint)smsComponent.ComponentType;

            // Execute the method and obtain the return values.
            ManagementBaseObject outParams = classInstance.InvokeMethod(methodName, inParams, null);
            // InvokeMethod runs before this try, so its exceptions reach the caller; only reading
            // and parsing Result are caught here.
            try
            {
                var resultAsStr = outParams["Result"].ToString();
                // The method's Result is parsed from its string form, so "0" becomes 0.
                returnValue = int.Parse(resultAsStr);
            }
            catch (Exception ex)
            {
                _logger.LogException($"while executing the method {methodName} [ReturnValue: {outParams["Result"]}]", ex);
            }

            return returnValue;
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                // The composite is released only on an explicit Dispose, not on the finalizer
                // path.
                if (disposing)
                {
                    if (_disposables != null)
                    {
                        _disposables.Dispose();
                    }

                }

                disposedValue = true;
            }
        }

        /// <summary>
        /// Suppressing finalization is standard for the dispose pattern once resources have been
        /// released here.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
