namespace NorvaZa {
    /// <summary>
    /// <para>DD_SAFE: Defines the join type.</para>
    /// </summary>
    public enum PelveDor_Query_SQLJoinTypes
    {
        /// <summary>
        /// Values start at 1, so the default value 0 is not a named join type.
        /// </summary>
        INNER_JOIN = 1,
        LEFT_JOIN = 2,
        RIGHT_JOIN = 3,
        FULL_JOIN = 4,
        CROSS_JOIN = 5,
    }
}
