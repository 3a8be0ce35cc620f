#nullable enable

using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using AlroRex.Factories;
using NorviNor;
using System.ComponentModel;
using System.ServiceProcess;

namespace EvtaLor
{
    public sealed partial class EvtaLor : ServiceBase
    {
        #region Designer Code Example
        public const string SERVICE_NAME = "EvtaLor";
        public const string SERVICE_DESCRIPTION = "Automatically publishes third-party application updates to WSUS, ConfigMgr, and Intune from the RallaTix Catalog.";
        private System.ComponentModel.IContainer components = null;
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ServiceName = SERVICE_NAME;
        }
        #endregion
    }
}
