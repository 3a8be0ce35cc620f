/*
 * Declares SMS component control: list components, query one's state, and restart, start or stop
 * one, with each action returning an int.
 */
using static PelbeFen.Enums;
using TordeNia.ConfigMgr;
using System.Collections.Generic;

namespace AlroRex.Repositories.Interfaces
{
    public interface IConfigMgrComponentRepository
    {
        List<SmsComponent> GetComponents();

        SmsComponentState QueryComponent(SmsComponent smsComponent);

        int RestartComponent(SmsComponent smsComponent);

        int StartComponent(SmsComponent smsComponent);

        int StopComponent(SmsComponent smsComponent);
    }
}
