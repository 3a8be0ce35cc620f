/*
 * Groups the enums that describe configuration items, their settings, deployment types and
 * detection methods. Members without an explicit value count up from the one before, so inserting
 * or reordering them shifts every later number that may already be stored or compared.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace TordeNia.ConfigMgr
{
    public enum CMConfigurationItemSettingMethodType
    {
        Value = 1,
        /// <summary>
        /// Takes the value 2, following Value.
        /// </summary>
        Count
    }

    public enum CMConfigurationItemSettingSourceType
    {
        Registry = 1,
        IisMetabase,
        SqlQuery,
        WqlQuery,
        Script,
        XPathQuery,
        ADQuery,
        Complex,
        SoftwareUpdate,
        File,
        Folder,
        RegistryKey,
        Assembly,
        Uri,
        Expression,
        CIM,
        ParameterizedSetting,
        PlistKey,
        MSI,
        MacDetection,
        /// <summary>
        /// Implicitly 21, the end of a run counting up from Registry = 1; adding members after it
        /// keeps earlier values unchanged.
        /// </summary>
        Unknown,
    }

    /// <summary>
    /// Codes are explicit and skip numbers such as 12 and 22, so each member keeps its value
    /// whatever the order.
    /// </summary>
    public enum CMConfigurationItemType
    {
        SoftwareUpdate = 1,
        Baseline = 2,
        OperatingSystem = 3,
        BusinessPolicy = 4,
        Application = 5,
        Driver = 6,
        OtherConfigurationItem = 7,
        SoftwareUpdateBundle = 8,
        AuthorizationList = 9,
        AppModel = 10,
        GlobalSettings = 11,
        GlobalExpression = 13,
        Platform = 14,
        DeploymentType = 21,
        InstallPolicyType = 24,
        DeploymentTechnology = 25,
        HostingTechnology = 26,
        InstallerTechnology = 27,
        PublishingItem = 28,
        ApplicationGroup = 29,
        SettingsDefinition = 40,
        ConfigurationPolicy = 50,
        VirtualEnvironment = 60,
        AbstractConfigurationItem = 70
    }

    public enum CMDeploymentTypeDesiredState
    {
        /// <summary>
        /// Counts from zero, so Required is the default value of this type.
        /// </summary>
        Required,
        Optional,
        Prohibited
    }

    public enum CMDesiredConfigType
    {
        REQUIRED = 1,
        NOT_ALLOWED = 2
    }

    public enum CMDetectionMethod
    {
        ProductCode,
        Script,
        Enhanced
    }
}
