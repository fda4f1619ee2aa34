/*
 * Sorts a receipt's payment report into cash, card, check and other totals. Each JournalPayment
 * pairs a type code with an amount. JournalPayments reads the outer static driverID to decide what
 * each code means. Cash, Card and Check return the amount of the first matching entry, or 0 if
 * there is none. Other adds up the remaining codes; for drivers 1-4 that means only 113 and 114.
 */
namespace UniwellECR
{
    using System.Collections.Generic;

    public partial class UniwellECR
    {
        public class JournalPayment
        {
            public int paymentType;
            public double paymentSum;
        }

        public class JournalPayments : List<JournalPayment>
        {
            /// <summary>
            /// Drivers 1-4 use code 115, drivers 9 and 10 use 8, and all others use 1125. The
            /// legacy readers build codes from "11" followed by a slot number, so slot 25 gives
            /// 1125. A second entry with the same code is ignored.
            /// </summary>
            public double Cash()
            {
                switch (driverID)
                {
                    case 1:
                    case 2:
                    case 3:
                    case 4:
                        for (int i = 0; i < Count; i++)
                        {
                            if (this[i].paymentType == 115) return this[i].paymentSum;
                        }
                        break;
                    case 9:
                    case 10:
                        for (int i = 0; i < Count; i++)
                        {
                            if (this[i].paymentType == 8) return this[i].paymentSum;
                        }
                        break;
                    default:
                        for (int i = 0; i < Count; i++)
                        {
                            if (this[i].paymentType == 1125) return this[i].paymentSum;
                        }
                        break;
                }
                return 0;
            }

            /// <summary>
            /// Code 1 for drivers 9 and 10, and 111 for every other driver, including 1-4.
            /// </summary>
            public double Card()
            {
                switch (driverID)
                {
                    case 9:
                    case 10:
                        for (int i = 0; i < Count; i++)
                        {
                            if (this[i].paymentType == 1) return this[i].paymentSum;
                        }
                        break;
                    default:
                        for (int i = 0; i < Count; i++)
                        {
                            if (this[i].paymentType == 111) return this[i].paymentSum;
                        }
                        break;
                }
                return 0;
            }

            /// <summary>
            /// Code 2 for drivers 9 and 10, and 112 otherwise.
            /// </summary>
            public double Check()
            {
                switch (driverID)
                {
                    case 9:
                    case 10:
                        for (int i = 0; i < Count; i++)
                        {

                            if (this[i].paymentType == 2) return this[i].paymentSum;
                        }
                        break;
                    default:
                        for (int i = 0; i < Count; i++)
                        {
                            if (this[i].paymentType == 112) return this[i].paymentSum;
                        }
                        break;
                }
                return 0;
            }

            /// <summary>
            /// E.g. for driver 5, entries 111:10, 113:5 and 120:3 give 8. For drivers 9 and 10,
            /// everything except codes 1, 2 and 8 counts.
            /// </summary>
            public double Other()
            {
                double Other = 0;
                switch (driverID)
                {
                    case 1:
                    case 2:
                    case 3:
                    case 4:
                        for (int i = 0; i < Count; i++)
                        {
                            if (this[i].paymentType == 113 || (this[i].paymentType == 114)) Other += this[i].paymentSum;
                        }
                        break;
                    case 9:
                    case 10:
                        for (int i = 0; i < Count; i++)
                        {
                            if (this[i].paymentType != 1 && this[i].paymentType != 2 && this[i].paymentType != 8) Other += this[i].paymentSum;
                        }
                        break;
                    default:
                        for (int i = 0; i < Count; i++)
                        {
                            if (this[i].paymentType != 111 && this[i].paymentType != 112 && this[i].paymentType != 1125) Other += this[i].paymentSum;
                        }
                        break;
                }
                return Other;
            }



        }
    }
}
