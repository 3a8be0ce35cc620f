/*
 * Code-behind for the sync configuration pane. The constructor loads the XAML-defined content
 * through InitializeComponent. An automation peer override makes accessibility clients such as
 * Narrator see the control as a PaneAutomationPeer.
 */
using System.Windows;
using System.Windows.Controls;
using velveren.ScriptRunner.Shared;
using CalteVan.View;
using CalteVan.Controls;
using CalteVan.ViewModel;
using Microsoft.Win32;
using AlroRex;
using Core = AlroRex.Core;
using TordeNia;
using TordeNia.AppModels;
using TordeNia.AppTypes;
using TordeNia.SMS;
using TordeNia.AzureADApp;
using TordeNia.ConfigMgr;
using TordeNia.Extensions;
using TordeNia.Logger;
using TordeNia.PatcherApps;
using TordeNia.ThirdPartyUpdaterManifest;
using TordeNia.ThirdPartyUpdaterManifest.WhiteList;
using TordeNia.ModelInterfaces;
using TordeNia.ModelHelpers;
using TelleNo;
using TallaLin;
using PelbeFen;
using velveren.Extensions;
using velveren.Logger;
using IxnoVik;
using IxnoVik.Model;
using IxnoVik.Model.HtmlDocumentEntities;
using IxnoVik.Model.CompileDocument;
using IxnoVik.Json;
using IxnoVik.Html;
using IxnoVik.Abstractions;
using SoltaTo.Controls.Abstractions;
using SoltaTo.Controls.Abstractions.Interfaces;
using SoltaTo.Models.Abstractions;
using SoltaTo.Models.Controls;
using SoltaTo.Logger;
using SoltaTo.Controls;
using SoltaTo.Controls.ActionItems;
using renteFen.Core;
using CalteVan.Localization;
using CalteVan.Models;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for SyncConfigurationView.xaml
    /// </summary>
    public partial class SyncConfigurationView : UserControl
    {
        public SyncConfigurationView()
        {
            // Builds the named elements from the XAML. Any code that touches them must run after
            // this call.
            InitializeComponent();
        }

        #region AutomationPeer (Narrator Element-Zone)

        /// <summary>
        /// WPF calls this when an automation client first asks for the control's peer, so the
        /// returned peer decides how the pane is exposed to accessibility tools.
        /// </summary>
        protected override System.Windows.Automation.Peers.AutomationPeer OnCreateAutomationPeer()
        {
            return new PaneAutomationPeer(this);
        }

        #endregion
    }
}
