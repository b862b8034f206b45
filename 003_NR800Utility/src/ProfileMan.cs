/*
 * Wraps a UHF frequency list and exposes its settings, deriving start, end, step and RSSI
 * threshold from the list's items. The constructor reads those values from the given list and then
 * replaces it with a list rebuilt by CreateNewList. A user-defined profile is regenerated from
 * start, end and step; a built-in one comes fresh from its ID. TryToGetFrequencyList gives callers
 * the wrapped list for a user profile and a newly built list for any other.
 */
using System.Linq;

using UM800LLibrary;

namespace NR800Utility
{
    class ProfileMan
    {
        #region // Defined Class
        //only for defined profiles
        private UHFFrequencyList _frequencyList = null;
        #endregion  // Class end

        #region // Member Access
        /// <summary>
        /// Returns the rebuilt, sorted list, not the one passed to the constructor.
        /// </summary>
        public UHFFrequencyList FrequencyList
        {
            get { return this._frequencyList; }
        }
        public UHFFrequencyList.FrequencyProfileIDConstants ProfileID
        {
            get { return _frequencyList.ProfileID; }
        }
        public int ListeningTime
        {
            get { return _frequencyList.ListeningTime; }
        }
        public int MaxAllocationTime
        {
            get { return _frequencyList.MaxAllocationTime; }
        }
        public int IdleTime
        {
            get { return _frequencyList.IdleTime; }
        }
        public int Count
        {
            get
            {
                return _frequencyList.Count;
            }
        }
        public double FrequencyIncrement
        {
            get
            {
                // The step is the gap between the first two items, e.g. 902.75 and 903.25 give
                // 0.5; a list with fewer than two items gives 0.
                return _frequencyList.Count > 1 ?
                        _frequencyList.Item[1].FrequencyMHz 
                        - _frequencyList.Item[0].FrequencyMHz : 0;
            }
        }
        public double StartFrequencyMHz
        {
            get
            {
                // An empty list reports 840 for both start and end.
                return _frequencyList.Count > 0 ?
                        _frequencyList.Item.First().FrequencyMHz: 840;
            }
        }
        public double EndFrequencyMHz
        {
            get
            {
                return _frequencyList.Count > 0 ?
                        _frequencyList.Item.Last().FrequencyMHz: 840;
            }
        }

        //for UI
        public string StartFrequencyMHzStr
        {
            get { return StartFrequencyMHz.ToString("F2"); }
        }
        public string EndFrequencyMHzStr
        {
            get { return EndFrequencyMHz.ToString("F2"); }
        }

        public int RSSIThreshHold
        {
            get
            {
                // Only the first item's threshold is used; other items are not consulted.
                return _frequencyList.Count > 0 ?
                        _frequencyList.Item.First().RSSIThreshHold : 0;
            }
        }
        #endregion  // Member Access

    #region // Method

        public ProfileMan( UHFFrequencyList frequencyList )
        {
            // Must be assigned first: every getter used as an argument below reads _frequencyList,
            // so a null list fails here.
            _frequencyList = frequencyList;
            // All arguments are evaluated from the original list before the field is overwritten
            // with the rebuilt one.
            _frequencyList = CreateNewList(ProfileID, ListeningTime, MaxAllocationTime, IdleTime,
                  StartFrequencyMHz, EndFrequencyMHz, FrequencyIncrement, RSSIThreshHold);
        }

        private static UHFFrequencyList CreateNewList(UHFFrequencyList.FrequencyProfileIDConstants profileID,
            int listeningTime, int maxAllocationTime, int idleTime, double startFrequencyMHz,
            double endFrequencyMHz, double frequencyIncrement, int rSSIThreshHold)
        {
            UHFFrequencyList frequencyList;
            // Only USER_DEFINED uses the timing, range, step and RSSI arguments; any other ID
            // builds its list from the ID alone.
            if (profileID == UHFFrequencyList.FrequencyProfileIDConstants.USER_DEFINED)
            {
                frequencyList = UHFFrequencyList.createFrequencyList(
                    profileID, listeningTime, maxAllocationTime,
                    idleTime, startFrequencyMHz, endFrequencyMHz,
                    frequencyIncrement, rSSIThreshHold );
            }
            else
            {    // built-in
                frequencyList = UHFFrequencyList.createFrequencyList(profileID);
            }

            // Every list this method returns is sorted descending, built-in or user-defined.
            UHFFrequencyList.SortFrequencyList(
                    frequencyList, UHFFrequencyList.SortOrderConstants.DESCENDING);

            return frequencyList;
        }

        public static UHFFrequencyList TryToGetFrequencyList(
            UHFFrequencyList.FrequencyProfileIDConstants profileId, ProfileMan sender)
        {
            // Returns null when sender is null; otherwise it is the same list object the
            // ProfileMan holds, so changes to it are shared.
            if (profileId == UHFFrequencyList.FrequencyProfileIDConstants.USER_DEFINED)
            {
                //user profile
                return sender?.FrequencyList;
            }
            else
            {
                //built-in profile
                return CreateNewList(profileId, 0, 0, 0,
                          0, 0, 0, 0);
            }
        }

    #endregion  // Method
    }
}
