using System;
using System.Collections.Generic;
using System.Management;
using AlroRex.Services.Interfaces;
using PelbeFen;
using VellaRix;
using TordeNia.ConfigMgr;
using StringComparison = System.StringComparison;
using SmsComponentState = PelbeFen.Enums.SmsComponentState;
using SmsComponentType = PelbeFen.Enums.SmsComponentType;

namespace AlroRex.ConfigMgr
{
  /// <summary>
  /// Wraps WMI access to the SMSComponentManager and SMSComponent classes on the SMS Provider named
  /// in the core settings.
  /// </summary>
  public class ConfigMgrComponentManager
  {
    private readonly ICoreSettingsService _coreSettingsService;
    private readonly Settings.CoreSettings _currentSettings;
    
    /// <summary>
    /// Connects only when the settings pass IsConfigured; otherwise Scope and ComponentSearcher
    /// stay null and every query or method call on this instance will fail.
    /// </summary>
    public ConfigMgrComponentManager(ICoreSettingsService coreSettingsService)
    {
      _coreSettingsService = coreSettingsService;
      _currentSettings = _coreSettingsService.GetCoreSettings();
      if (IsConfigured())
      {
        Connect();
      }
    }

    public ManagementScope Scope { get; private set; }

    public SmsComponent SmsComponent { get; set; }

    public ManagementObjectSearcher ComponentSearcher { get; private set; }

    private void Connect()
    {
      var currentSettings = _coreSettingsService.GetCoreSettings();
      Logger.Write("Connecting to server [" + currentSettings.SmsProviderName + "]", Logger.Severity.Information);
      // PacketPrivacy makes WMI sign and encrypt every packet, so the password and results are not
      // sent in clear text.
      var connectionOptions = new ConnectionOptions { Authentication = AuthenticationLevel.PacketPrivacy };
      // use credentials if SmsProviderName isn't same as computer
      if (!string.IsNullOrEmpty(currentSettings.SmsProviderName) && !string.Equals(currentSettings.SmsProviderName, Environment.MachineName, StringComparison.OrdinalIgnoreCase) && !string.IsNullOrEmpty(currentSettings.SmsLogin) && !string.IsNullOrEmpty(currentSettings.SmsPassword))
      {
        // WMI refuses explicit credentials on a local connection, so they are applied only for a
        // remote provider and only when both login and password are set; otherwise the process
        // identity is used.
        connectionOptions.Username = currentSettings.SmsLogin;
        connectionOptions.Password = currentSettings.SmsPassword;
      }
      if (!string.IsNullOrEmpty(currentSettings.SmsLogin))
        Logger.Write("Username=" + currentSettings.SmsLogin + (string.IsNullOrEmpty(currentSettings.SmsPassword) ? " and no password" : " and provided password"), Logger.Severity.Information);
      else
        Logger.Write("Using SYSTEM account", Logger.Severity.Information);
      // For provider "SRV01" this gives the path \\SRV01\root\DEFAULT.
      Scope = new ManagementScope("\\\\" + currentSettings.SmsProviderName + "\\root\\DEFAULT", connectionOptions);
      try
      {
        // Creating the searcher does not contact the server; the query runs on each Get(), so
        // connection errors surface in GetComponents rather than here.
        ComponentSearcher = new ManagementObjectSearcher(Scope, new ObjectQuery("SELECT * FROM SMSComponent"));
        Logger.Write("Successfully connected to [ServerName: " + currentSettings.SmsProviderName + "]", Logger.Severity.Warning);
      }
      catch (Exception e)
      {
        Logger.WriteException("while connecting to " + currentSettings.SmsProviderName + " ComponentManager", e);
        throw;
      }
    }

    /// <summary>
    /// The provider name is required. A username is optional, but if one is given a password must
    /// be too: ("SRV01", "", "") and ("SRV01", "u", "p") pass, ("SRV01", "u", "") fails.
    /// </summary>
    private bool IsConfigured(string smsProvider, string username, string password)
    {
      return !string.IsNullOrWhiteSpace(smsProvider) &&
             (string.IsNullOrWhiteSpace(username) ||
              !string.IsNullOrWhiteSpace(username) && !string.IsNullOrWhiteSpace(password));
    }

    public List<SmsComponent> GetComponents()
    {
      List<SmsComponent> componentList = new List<SmsComponent>();
      foreach (var v in ComponentSearcher.Get())
      {
        // Enum.Parse throws on a ComponentType the enum does not define, and the uint cast
        // requires ControlsAccepted to be boxed as a uint; either failure aborts the whole
        // listing.
        var smsComponent = new SmsComponent(v["ComponentName"].ToString(), 
          (SmsComponentType)Enum.Parse(typeof(SmsComponentType), v["ComponentType"].ToString()),
          (uint)v["ControlsAccepted"], v["ServerName"].ToString(), v["SiteCode"].ToString());

        componentList.Add(smsComponent);
      }

      return componentList;
    }

    public bool IsConfigured()
    {
      return IsConfigured(_currentSettings.SmsProviderName, _currentSettings.SmsLogin, _currentSettings.SmsPassword);
    }

    /// <summary>
    ///   Query a SMS Component.
    ///   <see href="https://docs.microsoft.com/en-us/mem/configmgr/develop/reference/core/servers/configure-sites-and-components/smscomponentmanager-methods#bmethod-query" />
    /// </summary>
    /// <param name="smsComponent"></param>
    /// <returns></returns>
    public SmsComponentState QueryComponent(SmsComponent smsComponent)
    {
      // Stopped is also what is returned when the call or the parse fails, so callers cannot tell
      // a failed query from a stopped component.
      var state = SmsComponentState.Stopped;
      var methodName = "Query";
      var componentClass = new ManagementClass(Scope, new ManagementPath("SMSComponentManager"), null);
      var inputParam = componentClass.GetMethodParameters(methodName);
      inputParam["ComponentName"] = smsComponent.ComponentName;
      inputParam["ServerName"] = smsComponent.ServerName;
      // Passes the enum value itself, where ExecuteMethod passes it as an int.
      inputParam["ComponentType"] = smsComponent.ComponentType;
      try
      {
        var componentManager = new ManagementClass(Scope, new ManagementPath("SMSComponentManager"), null);
        var outParams = componentManager.InvokeMethod(methodName, inputParam, null);
        try
        {
          state = (SmsComponentState)Enum.Parse(typeof(SmsComponentState), outParams["Result"].ToString());

        }
        catch (Exception e)
        {
          Logger.WriteException(string.Format("while querying for component state. [Component: {0}]. Unknown component state: {1}", smsComponent, outParams["Result"]), e);
        }
      }
      catch (Exception e)
      {
        Logger.WriteException(string.Format("while querying for component state. [Component: {0}]", smsComponent), e);
      }

      return state;
    }
    
    /// <summary>
    ///   Restart a SMS component.
    ///   <see href="https://docs.microsoft.com/en-us/mem/configmgr/develop/reference/core/servers/configure-sites-and-components/smscomponentmanager-methods#bmethod-restart" />
    /// </summary>
    /// <param name="smsComponent"></param>
    /// <returns>0 - if successful, else 1</returns>
    public int RestartComponent(SmsComponent smsComponent)
    {
      bool componentRunning = true, runStateSet = false;
      // Each tick sleeps one second on top of the query time, so 120 ticks is at least two minutes
      // per phase.
      int waitTimer = 0;
      if (StopComponent(smsComponent) == 0)
      {
        while (!runStateSet & componentRunning){ //wait for component to stop
          // The loop ends early once a query reports Stopped or any state other than Running or
          // Stopping.
          if (waitTimer > 120){ //fail if it hasn't shutdown in 120 ticks
            break;
          }
          var smsComponentState = QueryComponent(smsComponent); 
          componentRunning = smsComponentState == SmsComponentState.Running || smsComponentState == SmsComponentState.Stopping;  //see if the component has stopped.
          runStateSet = smsComponentState == SmsComponentState.Stopped; //was its state FINALLY set to stopped or will we keep looping until timeout.
          waitTimer++;
          System.Threading.Thread.Sleep(1000);
        }

        if (runStateSet)
        {
          if (StartComponent(smsComponent) == 0) //start back up after the shutdown
          { 
            if (waitTimer < 120){
              waitTimer = 0; //reset timer and runstate bool; now we're looking at the start sequence
              componentRunning = true;
              runStateSet = false;
              // This phase waits while the component reports Starting and stops waiting on any
              // other state.
              while (!runStateSet & componentRunning){
                if (waitTimer >= 120){ //fail if it hasn't finished initiating in 120 ticks
                  break;
                }
                var smsComponentState = QueryComponent(smsComponent);
                componentRunning = smsComponentState == SmsComponentState.Starting; //still initiating
                runStateSet = smsComponentState == SmsComponentState.Stopped;
                waitTimer++;
                System.Threading.Thread.Sleep(1000);
              }
              if (waitTimer < 120)
              {
                return 0; //good! finished. 
              }
            }
          }
        }
      }
      return 1;
    }

    /// <summary>
    ///   Start a SMS component.
    ///   <see href="https://docs.microsoft.com/en-us/mem/configmgr/develop/reference/core/servers/configure-sites-and-components/smscomponentmanager-methods#bmethod-start" />
    /// </summary>
    /// <param name="smsComponent"></param>
    /// <returns>0 - if successful, else 1</returns>
    public int StartComponent(SmsComponent smsComponent)
    {
      return ExecuteMethod("Start", smsComponent);
    }

    /// <summary>
    ///   Stop a SMS component.
    ///   <see href="https://docs.microsoft.com/en-us/mem/configmgr/develop/reference/core/servers/configure-sites-and-components/smscomponentmanager-methods#bmethod-stop" />
    /// </summary>
    /// <param name="smsComponent"></param>
    /// <returns>0 - if successful, else 1</returns>
    public int StopComponent(SmsComponent smsComponent)
    {
      return ExecuteMethod("Stop", smsComponent);
    }

    private int ExecuteMethod(string methodName, SmsComponent smsComponent)
    {
      // 1 stays the result when Result cannot be parsed. InvokeMethod sits outside the try, so WMI
      // errors reach the caller as exceptions.
      int returnValue = 1;
      var componentClass = new ManagementClass(Scope, new ManagementPath("SMSComponentManager"), null);
      var inputParam = componentClass.GetMethodParameters(methodName);
      inputParam["ComponentName"] = smsComponent.ComponentName;
      inputParam["ServerName"] = smsComponent.ServerName;
      inputParam["ComponentType"] = (int)smsComponent.ComponentType;

      var componentManager = new ManagementClass(Scope, new ManagementPath("SMSComponentManager"), null);
      var outParams = componentManager.InvokeMethod(methodName, inputParam, null);
      try
      {
        // Result holds the provider's return code; callers treat 0 as success.
        returnValue = int.Parse(outParams["Result"].ToString());
      }
      catch (Exception e)
      {
        Logger.WriteException(string.Format("while executing the method {0} [ReturnValue: {1}]", methodName, outParams["Result"]), e);
      }

      return returnValue;
    }
  }
}
