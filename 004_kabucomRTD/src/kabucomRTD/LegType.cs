namespace kabucomRTD
{
    /// <summary>
    /// Bar interval for price charts, from one minute to one month.
    /// </summary>
    public enum LegType
    {
        min1,   // 分足1分
        min5,   // 分足5分
        min10,  // 分足10分
        min15,  // 分足15分
        min30,  // 分足30分
        day,    // 日足
        week,   // 週足
        month   // 月足
    };
}
