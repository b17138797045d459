/*
 * Groups the enums shared across the reservation code inside the ENUMS class. Tools converts
 * ResType, UserAccess, ChargeRate and CWCategory to and from display strings, so renaming a member
 * or changing a value changes those mappings.
 */
namespace WebRes.Util.Globals
{
    public class ENUMS
    {
        public ENUMS()
        {
        }

        public enum ResType
        {
            StandardSuccess = 0,
            StandardFail = 1,
            TestSuccess = 2,
            TestFail = 3,
            Standard = 4,
            Test = 5,
            NewOnline = 6,
            ExchangeRes = 7,
            ExchangeWO = 8
        }

        public enum StayType
        {
            Daily = 0,
            Weekly = 1,
            Monthly = 2,
            Seasonal = 3,
            Annual = 4
        }

        /// <summary>
        /// Numbered differently from StayType: Monthly is 0 here while Daily is 0 there, so a value
        /// cannot be cast from one to the other.
        /// </summary>
        public enum StayDuration
        {
            Monthly = 0,
            Weekly = 1,
            Daily = 2,
            Season = 3,
            annual = 4
        }

        public enum SiteAccess
        {
            Pullthrough = 0,
            BackIn = 1
        }

        /// <summary>
        /// No member has the value 6; Complimentary and RateCode both become "RatePeriod" in
        /// Tools.ChargeRateToString.
        /// </summary>
        public enum ChargeRate
        {
            Daily = 0,
            Weekly = 1,
            Monthly = 2,
            Seasonal = 3,
            Annual = 4,
            Complimentary = 5,
            RateCode = 7
        }

        public enum HookupType
        {
            Electric = 0,
            Water = 1,
            Sewer = 2,
            Phone = 3
        }

        /// <summary>
        /// No member has the value 1, and NA uses -1, below Campsite's 0.
        /// </summary>
        public enum SiteType
        {
            NA = -1,
            Campsite = 0,
            Cabin = 2,
            BoatSlip = 3,
            Room = 4,
            StorageUnit = 5,
            Bed = 6
        }

        /// <summary>
        /// Implicitly numbered 0 to 4 in declaration order; Tools turns NoAccess into "User" when
        /// converting to text.
        /// </summary>
        public enum UserAccess
        {
            Administrator,
            ManagerL2,
            ManagerL1,
            User,
            NoAccess
        }

        public enum ReservationSearch
        {
            ChekedInDate = 0,
            CheckedOutDate = 1
        }

        public enum CWCategory
        {
            ChargeItem,
            Discount,
            ReservationFee
        }
    }
}
