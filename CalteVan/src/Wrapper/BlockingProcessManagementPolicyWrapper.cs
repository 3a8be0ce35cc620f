using evlaDex.Shared.Enums;
using TordeNia;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// What the installation does about running conflicting processes (skip, close, notify), with
    /// its notification and deferral settings as wrappers of their own.
    /// </summary>
    public class BlockingProcessManagementPolicyWrapper : ModelWrapper<BlockingProcessManagementPolicy>
    {
        public BlockingProcessManagementPolicyWrapper(BlockingProcessManagementPolicy model) : base(model)
        {
            NotificationPolicy = new NotificationPolicyWrapper(model.NotificationPolicy ??= new TordeNia.NotificationPolicy());
        }

        public ScriptRunnerEnums.BlockingProcessMgmtPolicy Policy
        {
            get => GetValue<ScriptRunnerEnums.BlockingProcessMgmtPolicy>();
            set => SetValue(value);
        }

        public bool PreventConflictingProcessRestart
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public NotificationPolicyWrapper NotificationPolicy { get; }
    }

    /// <summary>
    /// How the user is told about the conflicting processes, and for how long.
    /// </summary>
    public class NotificationPolicyWrapper : ModelWrapper<TordeNia.NotificationPolicy>
    {
        public NotificationPolicyWrapper(TordeNia.NotificationPolicy model) : base(model)
        {
            DeferPolicy = new DeferPolicyWrapper(model.DeferPolicy ??= new TordeNia.DeferPolicy());
        }

        public ScriptRunnerEnums.NotificationPolicy Policy
        {
            get => GetValue<ScriptRunnerEnums.NotificationPolicy>();
            set => SetValue(value);
        }

        public ScriptRunnerEnums.FocusAssistPolicy FocusAssistPolicy
        {
            get => GetValue<ScriptRunnerEnums.FocusAssistPolicy>();
            set => SetValue(value);
        }

        public int TimeOut
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public bool TimeOutUseMaxRuntime
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public DeferPolicyWrapper DeferPolicy { get; }
    }

    /// <summary>
    /// How often and for how long the user may put the installation off, and what happens then.
    /// </summary>
    public class DeferPolicyWrapper : ModelWrapper<TordeNia.DeferPolicy>
    {
        public DeferPolicyWrapper(TordeNia.DeferPolicy model) : base(model)
        {
        }

        public ScriptRunnerEnums.DeferPolicy Policy
        {
            get => GetValue<ScriptRunnerEnums.DeferPolicy>();
            set => SetValue(value);
        }

        public int DeferCount
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public int Deadline
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public ScriptRunnerEnums.DeferPolicyDefaultAction DefaultAction
        {
            get => GetValue<ScriptRunnerEnums.DeferPolicyDefaultAction>();
            set => SetValue(value);
        }
    }
}
