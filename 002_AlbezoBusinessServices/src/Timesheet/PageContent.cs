namespace Albezo.BusinessServices.Timesheet
{
    /// <summary>
    /// Page content ids of the time entry rule texts; each member's number is its id.
    /// </summary>
    public enum PageContent
    {
        Msg56831 = 56831,
        Msg56832 = 56832,
        Msg56833 = 56833,
        Msg56834 = 56834,
        Msg56835 = 56835,
        Msg56836 = 56836,
        Msg56838 = 56838,
        Msg77109 = 77109,
        Msg77110 = 77110,
        Msg77111 = 77111,
        Msg77112 = 77112,
        Msg77113 = 77113,
        Msg77114 = 77114
    }
}
