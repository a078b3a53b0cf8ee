using System;
using System.Collections.Generic;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0011: one action for a lock, sent also to the locks of the broadcast list. Own fields:
    /// action (1: 0 none, 1 ZAC response, 2 remote command, 3 audits, 4 factory reset,
    /// 5 diagnostics), its parameters (ZAC status 1 + node ID 2; command 1; audit count 2; magic
    /// key 2; none), broadcast count (2), then each device ID (4). A later action replaces the
    /// earlier one.
    /// </summary>
    [Serializable]
    public class XDHSP_LockControl : XDHSP
    {
        public enum eZACStatus : byte
        {
            Accept,
            Reject,
            Nonzac
        };

        public enum eRemoteLockCommand : byte
        {
            Lock,
            Unlock,
            LockOutside,
            UnlockOutside,
            ClearAlarm,
            EvacuationMode,
            ControllerReset,
            TBOLock,
            Undefined
        };

        private byte m_Action;
        private byte[] m_Parameters = new byte[0];
        private readonly List<uint> m_BroadcastList = new List<uint>();

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_LockControl; }
        }

        public void ZACResponse(eZACStatus status, ushort zacNodeId)
        {
            XDHSPWriter parameters = new XDHSPWriter();
            parameters.Write((byte)status);
            parameters.Write(zacNodeId);
            SetAction(1, parameters);
        }

        public void RemoteCommand(eRemoteLockCommand command)
        {
            XDHSPWriter parameters = new XDHSPWriter();
            parameters.Write((byte)command);
            SetAction(2, parameters);
        }

        public void GetMostRecentAudits(ushort count)
        {
            XDHSPWriter parameters = new XDHSPWriter();
            parameters.Write(count);
            SetAction(3, parameters);
        }

        public void FactoryReset(ushort magicKey)
        {
            XDHSPWriter parameters = new XDHSPWriter();
            parameters.Write(magicKey);
            SetAction(4, parameters);
        }

        public void GetDiagnostics()
        {
            SetAction(5, new XDHSPWriter());
        }

        public void AddToBroadcastList(uint deviceId)
        {
            m_BroadcastList.Add(deviceId);
        }

        private void SetAction(byte action, XDHSPWriter parameters)
        {
            m_Action = action;
            m_Parameters = parameters.ToArray();
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            writer.Write(m_Action);
            writer.Write(m_Parameters, m_Parameters.Length);
            writer.Write(checked((ushort)m_BroadcastList.Count));
            foreach (uint deviceId in m_BroadcastList)
                writer.Write(deviceId);
        }
    }
}
