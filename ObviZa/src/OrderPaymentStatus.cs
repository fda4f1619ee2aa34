/*
 * Payment states of an order, each given an explicit number.
 */
using System;

namespace ObviZa.SynchronizationService
{
    public enum OrderPaymentStatus
    {
        /// <summary>
        /// None is zero, so a field left unset reads as None.
        /// </summary>
        None = 0,
        AtProcessor = 1,
        Declined = 2,
        Pending = 3,
        AuthorizationConfirmed = 4,
        CaptureConfirmed = 5,
        PartialRefund = 6,
        Refund = 7,
        Chargeback = 8,
        Other = 9,
        Offline = 10,
        PartialCaptureConfirmed = 11,
        Void = 12
    }
}
