/*
 * Declares the business-logic hooks a RADIUS server calls: packet authentication, accounting
 * start, stop and other, forwarding notices, loading clients, writing errors, and two callbacks
 * taking an untyped state.
 */
#region Using Directives

using System.Security.Cryptography;

#endregion

namespace Melretro.RADIUS.Common
{
    #region IBusiness

    public interface IBusiness
    {
        int Authenticate(RadiusPacket Packet);
        void AccountingStart(RadiusPacket Packet);
        void AccountingStop(RadiusPacket Packet);
        void AccountingOther(RadiusPacket Packet);
        /// <summary>
        /// Each forwarding hook gets the packet and the target address as a string.
        /// </summary>
        void OnForwardRequest(RadiusPacket Packet, string TargetIP);
        void OnForwardAccounting(RadiusPacket Packet, string TargetIP);
        void OnForwardToNAS(RadiusPacket Packet, string TargetIP);        
        ClientCollection LoadClients();
        long WriteError(string Message, long ErrorID);
        /// <summary>
        /// The single object parameter matches the System.Threading callback delegate shape.
        /// </summary>
        void NotifyByEmail(object State);
        void ScheduledMaintenance(object State);
    }

    #endregion
}
