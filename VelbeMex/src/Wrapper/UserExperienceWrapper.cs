/*
 * Wraps a UserExperience model for editing and keeps its install-context, logon and
 * user-interaction settings consistent. Values are stored in the base wrapper and read and written
 * through GetValue and SetValue, keyed by property name. ValidateProperty, also keyed by property
 * name, is where a change to one setting runs the rule methods that rewrite dependent flags or
 * yield error texts. Each AllowEdit flag is the AND of an Inherit flag and a CanEdit flag, and the
 * setters of both inputs recompute it. Some getters also clear CanEdit flags when read, so reading
 * InstallationBehavior or LogonRequirement can change state.
 */
using static PelbeFen.Enums;
using System.Collections.Generic;
using TordeNia.ConfigMgr;
using InstallationBehavior = evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior;

namespace VelbeMex.Wrapper
{
  public class UserExperienceWrapper : ModelWrapper<UserExperience>
  {
    /// <summary>
    /// Runtime limits in minutes, matching the messages in ValidateProperty: an estimated runtime
    /// of 0 to 720, a maximum runtime of 15 to 720.
    /// </summary>
    private const int estimatedRuntimeMinValue = 0;
    private const int maxRuntimeMinValue = 15;
    private const int runtimeMaxValue = 720;

    public UserExperienceWrapper( UserExperience model ) : base( model )
    {
    }

        /// <summary>
        /// The getter computes the AND from its two inputs and never reads back the value its
        /// setter stores. For example, with Inherit true and CanEdit false it returns false
        /// whatever was last assigned.
        /// </summary>
        public bool AllowEditInstallationBehavior
        {
            get { return InheritInstallationBehavior && CanEditInstallationBehavior; }
            set { SetValue( value ); }
        }
        public bool AllowEditLogonRequirement
        {
            get { return InheritLogonRequirement && CanEditLogonRequirement; }
            set { SetValue( value ); }
    }

    public bool AllowEditUserInteraction
    {
      get { return InheritAllowUserInteraction && CanEditUserInteraction; }
      set { SetValue( value ); }
        }
        public bool AllowUserInteraction
        {
            get { return GetValue<bool>(nameof(AllowUserInteraction)); }
            set { SetValue( value ); }
        }
        public bool CanDefineAvailableSettings
        {
            get { return GetValue<bool>(nameof(CanDefineAvailableSettings)); }
            set { SetValue( value ); }
        }
    /// <summary>
    /// Setting this flag also reassigns AllowEditInstallationBehavior from the new value and the
    /// current Inherit flag. The same pattern holds for the other CanEdit and Inherit pairs, so
    /// changing either input keeps the stored AllowEdit copy in step.
    /// </summary>
    public bool CanEditInstallationBehavior
    {
      get { return GetValue<bool>(nameof(CanEditInstallationBehavior) ); }
      set
      {
        SetValue(value);
        AllowEditInstallationBehavior = value && InheritInstallationBehavior;
      } 
    }
    public bool CanEditLogonRequirement
    {
      get { return GetValue<bool>(nameof(CanEditLogonRequirement)); }
      set
      {
        SetValue(value);
        AllowEditLogonRequirement = value && InheritLogonRequirement;
      }
    }
    public bool CanEditUserInteraction
    {
      get { return GetValue<bool>(nameof(CanEditUserInteraction)); }
      set
      {
        SetValue(value);
        AllowEditUserInteraction = value && InheritAllowUserInteraction;
      }
    }
    /// <summary>
    /// The range is not enforced on assignment; ValidateProperty only reports values outside 0 to
    /// 720.
    /// </summary>
    public int EstimatedRuntime
    {
      get { return GetValue<int>(nameof(EstimatedRuntime)); }
      set { SetValue( value ); }
    }
    public bool InheritAllowUserInteraction
    {
      get { return GetValue<bool>(nameof(InheritAllowUserInteraction)); }
      set
      {
        SetValue(value);
        AllowEditUserInteraction = value && CanEditUserInteraction;
      }
    }
    public bool InheritEstimatedRuntime
    {
      get { return GetValue<bool>(nameof(InheritEstimatedRuntime) ); }
      set { SetValue( value ); }
    }
    public bool InheritInstallationBehavior
    {
      get { return GetValue<bool>(nameof(InheritInstallationBehavior)); }
      set
      {
        SetValue(value);
        AllowEditInstallationBehavior = value && CanEditInstallationBehavior;
      }
    }
    public bool InheritLogonRequirement
    {
      get { return GetValue<bool>(nameof(InheritLogonRequirement) ); }
      set
      {
        SetValue(value);
        AllowEditLogonRequirement = value && CanEditLogonRequirement;
      }
    }
    public bool InheritMaxRuntime
    {
      get { return GetValue<bool>(nameof(InheritMaxRuntime) ); }
      set { SetValue( value ); }
    }
    public bool InheritProgramVisibility
    {
      get { return GetValue<bool>(nameof(InheritProgramVisibility) ); }
      set { SetValue( value ); }
    }
    public bool InheritRestartBehavior
    {
      get { return GetValue<bool>(nameof(InheritRestartBehavior) ); }
      set { SetValue( value ); }
    }
    /// <summary>
    /// With a per-user install, any read clears CanEditLogonRequirement and CanEditUserInteraction.
    /// Through their setters this also clears the two matching AllowEdit flags, so bindings and
    /// other getters that read this value write state.
    /// </summary>
    public InstallationBehavior InstallationBehavior
    {
      get
      {
        var tempValue = GetValue<InstallationBehavior>(nameof(InstallationBehavior));
        if(tempValue == InstallationBehavior.User)
        {
          CanEditLogonRequirement = false;
          CanEditUserInteraction = false;
        }
        return tempValue;
      }
      set { SetValue( value ); }
    }
    public LogonRequirement LogonRequirement
    {
      get
      {
        var tempValue = GetValue<LogonRequirement>(nameof(LogonRequirement));
        // Two combinations lock user interaction off whenever the value is read: LoggedOnOrOff
        // with Any, and NoUserLoggedOn with System. Each check reads InstallationBehavior, whose
        // own getter may clear edit flags first.
        if( tempValue == LogonRequirement.LoggedOnOrOff && InstallationBehavior == InstallationBehavior.Any)
        {
          CanEditUserInteraction = false;
          AllowUserInteraction = false;
        }

        if( tempValue == LogonRequirement.NoUserLoggedOn && InstallationBehavior == InstallationBehavior.System )
        {
          CanEditUserInteraction = false;
          AllowUserInteraction = false;
        }

        return GetValue<LogonRequirement>(nameof(LogonRequirement) );
      }
      set { SetValue( value ); }
    }
    /// <summary>
    /// Like EstimatedRuntime, out-of-range values are stored and only reported by ValidateProperty,
    /// here outside 15 to 720.
    /// </summary>
    public int MaxRuntime
    {
      get { return GetValue<int>(nameof(MaxRuntime) ); }
      set { SetValue( value ); }
    }
    public ProgramVisibility ProgramVisibility
    {
      get { return GetValue<ProgramVisibility>(nameof(ProgramVisibility) ); }
      set { SetValue( value ); }
    }
    public RestartBehavior RestartBehavior
    {
      get { return GetValue<RestartBehavior>(nameof(RestartBehavior) ); }
      set { SetValue( value ); }
    }

    #region Validation
        /// <summary>
        /// Runs when the install context changes. A per-user install fixes logon to
        /// OnlyLoggedOn, allows interaction but locks it, and sets all three inherit
        /// flags.
        /// </summary>
        private void ValidateInstallationBehavior()
        {
            switch (InstallationBehavior)
            {
                case InstallationBehavior.User:
                    LogonRequirement = LogonRequirement.OnlyLoggedOn;
                    // The CanEdit flags are cleared before the Inherit flags are set. Each Inherit
                    // setter then computes its AllowEdit as true AND false, which leaves logon and
                    // interaction locked while still inherited.
                    CanEditLogonRequirement = false;
                    AllowUserInteraction = true;
                    CanEditUserInteraction = false;
                    // InheritInstallationBehavior becomes true, so its AllowEdit flag ends up
                    // equal to whatever CanEditInstallationBehavior already holds.
                    InheritInstallationBehavior = true;
                    InheritLogonRequirement = true;
                    InheritAllowUserInteraction = true;
                    break;

                // With Any, the logon requirement stays editable, and the interaction flags depend
                // on the logon requirement currently stored.
                case InstallationBehavior.Any:
                    CanEditLogonRequirement = true;

                    switch( LogonRequirement )
                    {
                        case LogonRequirement.LoggedOnOrOff:
                            AllowUserInteraction = false;
                            CanEditUserInteraction = false;
                            InheritLogonRequirement = true;
                            InheritAllowUserInteraction = true;
                            break;

                        // This combination is not kept: it is switched to
                        // LoggedOnOrOff.
                        case LogonRequirement.NoUserLoggedOn:
                            LogonRequirement = LogonRequirement.LoggedOnOrOff;
                            break;

                        // OnlyLoggedOn, or any other value, turns interaction off but leaves it
                        // editable.
                        default:
                            AllowUserInteraction = false;
                            CanEditUserInteraction = true;
                            break;
                    }

                    break;

                // System, or any other install context, makes logon and interaction editable and
                // starts interaction off.
                default:
                    AllowUserInteraction = false;
                    CanEditLogonRequirement = true;
                    CanEditUserInteraction = true;
                    break;
            }
        }
    /// <summary>
    /// Returns an error text only for NoUserLoggedOn with a system-or-user install. Every
    /// other case adjusts the interaction flags and returns null.
    /// </summary>
    private string ValidateLogonRequirement()
    {
      switch( LogonRequirement )
      {
        // Any and System give the same result here, while a per-user install leaves the flags
        // unchanged.
        case LogonRequirement.OnlyLoggedOn:
          if( InstallationBehavior == InstallationBehavior.Any )
          {
            AllowUserInteraction = false;
            CanEditUserInteraction = true;
          }
          else if( InstallationBehavior == InstallationBehavior.System )
          {
            AllowUserInteraction = false;
            CanEditUserInteraction = true;
          }
          break;
        // With Any, interaction is forced off, locked and inherited; every other context only
        // unlocks it.
        case LogonRequirement.LoggedOnOrOff:
          if( InstallationBehavior == InstallationBehavior.Any )
          {
            AllowUserInteraction = false;
            CanEditUserInteraction = false;
            InheritAllowUserInteraction = true;
          }
          else
          {
            CanEditUserInteraction = true;
          }
          break;
        case LogonRequirement.NoUserLoggedOn:
          // With Any, interaction is unlocked and the error text returned at once, so the two
          // assignments below are skipped. Other contexts force interaction off and inherited.
          if(InstallationBehavior == InstallationBehavior.Any)
          {
            CanEditUserInteraction = true;
            return "Not a valid User Experience configuration";
          }
          AllowUserInteraction = false;
          InheritAllowUserInteraction = true;
          break;
      }

      return null;
    }
    #endregion

    /// <summary>
    /// Returns zero or more error texts for one property; some cases only rewrite related flags and
    /// yield nothing. Because this is an iterator, the switch, side effects included, runs only
    /// when the caller enumerates the result.
    /// </summary>
    protected override IEnumerable<string> ValidateProperty(string propertyName)
    {
      string tempReturn;
      switch( propertyName )
      {
        case nameof( InstallationBehavior ):
          ValidateInstallationBehavior();
          break;
        case nameof( LogonRequirement ):
          tempReturn = ValidateLogonRequirement();
          // A null or blank result from the rule means the value is valid, so nothing is yielded.
          if( string.IsNullOrWhiteSpace( tempReturn ) )
            break;
          yield return tempReturn;
          break;

        case nameof( MaxRuntime ):
          // Both bounds are inclusive: 10 is below 15 and fails, while 15 and 720 pass.
          if( MaxRuntime > runtimeMaxValue || MaxRuntime < maxRuntimeMinValue )
            yield return "Max Runtime must be between 15 and 720 minutes";
          break;
        case nameof( EstimatedRuntime ):
          // For example, 0 passes and 721 fails.
          if( EstimatedRuntime > runtimeMaxValue || EstimatedRuntime < estimatedRuntimeMinValue )
            yield return "Estimated Runtime must be between 0 and 720 minutes";
          break;

        // Under a per-user install, changing the inherited install setting makes the two
        // dependent inherit flags follow it. Other install contexts leave them untouched.
        case nameof( InheritInstallationBehavior ):
          if( InstallationBehavior != InstallationBehavior.User )
            break;
          InheritLogonRequirement = InheritInstallationBehavior;
          InheritAllowUserInteraction = InheritInstallationBehavior;
          break;

        case nameof( InheritAllowUserInteraction ):
          // The two checks need different install contexts, User and Any, so at most one text is
          // yielded. Under Any, the second check applies only while the logon requirement is
          // LoggedOnOrOff.
          if( InheritInstallationBehavior && !InheritAllowUserInteraction 
              && InstallationBehavior == InstallationBehavior.User )
          {
            yield return "You must inherit User Interaction if a User based install is selected";           
          }
          if( InheritInstallationBehavior && !InheritAllowUserInteraction
             && InstallationBehavior == InstallationBehavior.Any
              && LogonRequirement == LogonRequirement.LoggedOnOrOff )
          {
            yield return "You must inherit User Interaction if system or user install is selected";
          }

          break;

        case nameof( InheritLogonRequirement ):
          // Inherit off for the logon requirement is an error only while the install setting is
          // inherited and the context is User or Any. System and any other context yield nothing.
          if( InheritInstallationBehavior && !InheritLogonRequirement 
              && InstallationBehavior == InstallationBehavior.User )
          {
            yield return "You must inherit Logon Requirement if a User based install is selected";
          }
          else if( InheritInstallationBehavior && !InheritLogonRequirement 
              && InstallationBehavior == InstallationBehavior.Any )
          {
            yield return "You must inherit Logon Requirement if system or user install is selected";
          }
          break;
      }
    }
  }
}
