/*
 * Keeps a process-wide table of GS1 application identifier codes, each paired with a minimum and
 * maximum length, and lets callers change those lengths at run time. LoadIdentifiers builds the
 * table when the type is first initialized and stores it in the static Identifiers array, the only
 * state the static methods share. The two OverrideAICode overloads walk that array and rewrite the
 * lengths of every entry whose code begins with a given prefix, changing the existing objects in
 * place. ResetAICodes swaps in a freshly built array, so overrides last only until the next reset
 * and must be applied again after it.
 */
namespace Valtatia.Barcoding.Parsing
{
    /// <summary>
    ///     Contains all of the GS1 identifier codes from the spec online at:
    ///     http://test.gs1.org/barcodes/ean/
    /// </summary>
    public class GS1ApplicationIdentifier
    {
        #region public fields/properties

        /// <summary>
        ///     GS1 Application Identifier Code
        /// </summary>
        public string AICode { get; }
        /// <summary>
        ///     Specified min length for this application identifier
        /// </summary>
        public int MinLength { get; private set; }

        /// <summary>
        ///     Specified max length for this application identifier
        /// </summary>
        public int MaxLength { get; private set; }

        /// <summary>
        ///     Not the value of the AI itself... For AICode "XXnnn", this returns AI Length "XX" or AI Length "XXn"
        /// </summary>
        public int CodeLength => AICode.Length;

        /// <summary>
        ///     AIs with variable lengths have this flag set to true.
        /// </summary>
        public bool IsVariable => MinLength < MaxLength;

        #endregion

        #region public methods

        /// <summary>
        /// Shared lookup table, filled by LoadIdentifiers during static initialization, so it
        /// already holds entries before any static method of this class runs. Both OverrideAICode
        /// overloads read this field and ResetAICodes replaces it. Code that copied the array
        /// reference earlier keeps pointing at the old array after a reset. Every code in the table
        /// is two, three or four characters long, so CodeLength on an entry is 2, 3 or 4. MinLength
        /// equal to MaxLength marks a fixed-length entry, for example "01" at 14 and 14.
        /// </summary>
        public static GS1ApplicationIdentifier[] Identifiers = LoadIdentifiers();

        /// <summary>
        ///     Lets you override an AICode.  This is useful if an AIcode has a length that does not conform to the
        ///     standards.
        /// </summary>
        /// <param name="strAICode">AI Code Prefix to match against</param>
        /// <param name="intFixedLength">(Total) Fixed Length of all matches</param>
        public static void OverrideAICode(string strAICode, int intFixedLength)
        {
            // Walks the whole array with no early exit, because one prefix may match many entries.
            // A full code such as "3100" hits one entry, "310" hits the six entries 3100 to 3105,
            // and "3" hits every code starting with 3, from "30" through the 39xx block. When
            // nothing matches, the loop finishes with no change and no error. The return value
            // therefore gives no sign of whether a prefix matched anything.
            foreach (GS1ApplicationIdentifier id in Identifiers)
            {
                // Matching is by prefix on the stored code, using string.StartsWith with its
                // default comparison. An empty prefix matches every entry, so OverrideAICode("",
                // 10) gives all entries a fixed length of 10. A null prefix makes StartsWith throw
                // ArgumentNullException on the first entry, before any length has changed. The
                // test runs one way only: a prefix longer than a code, such as "100" against "10",
                // does not match, because "10" does not start with "100".
                if (id.AICode.StartsWith(strAICode))
                {
                    // Both bounds get the same value, which turns the entry into a fixed-length
                    // one. IsVariable compares MinLength < MaxLength, so it becomes false even for
                    // codes that started out variable. For example, OverrideAICode("10", 20) moves
                    // "10" from 0..20, where IsVariable is true, to 20..20, where it is false. The
                    // write goes to the object already inside the array. The private setter is
                    // reachable here because this static method belongs to the same class.
                    id.MinLength = intFixedLength;
                    // The value is stored as given, with no range check, so zero or a negative
                    // number is kept as is; with intFixedLength 0 the entry reads 0..0 and
                    // IsVariable is false. A later call with an overlapping prefix overwrites
                    // these values, so for each entry the last matching call wins. For example,
                    // OverrideAICode("31", 8) followed by OverrideAICode("3100", 10) leaves 3100
                    // at 10..10 and 3101 at 8..8.
                    id.MaxLength = intFixedLength;
                }
            }
        }

        /// <summary>
        ///     Lets you override an AICode.  This is useful if an AIcode has a length that does not conform to the
        ///     standards.
        /// </summary>
        /// <param name="strAICode">AI Code Prefix to match against</param>
        /// <param name="intMinLength">(Total) Minimum Length of all matches</param>
        /// <param name="intMaxLength">(Total) Maximum Length of all matches</param>
        public static void OverrideAICode(string strAICode, int intMinLength, int intMaxLength)
        {
            // Same full-array walk as the fixed-length overload, but it writes separate bounds.
            // That lets it make a fixed entry variable, or widen or narrow the range of a variable
            // one. Every entry whose code starts with the prefix is changed. For example, "392"
            // touches 3920 to 3929, all ten of which start at 0..15 in the default table. A prefix
            // that matches nothing changes nothing and reports nothing.
            foreach (GS1ApplicationIdentifier id in Identifiers)
            {
                // The prefix test is the same as in the other overload: an empty prefix matches
                // every entry, and a null one throws from StartsWith on the first entry. Both
                // overloads mutate the same shared objects, so they can be mixed freely.
                // Overlapping calls overwrite each other in call order, and each entry keeps the
                // values from the last call that matched it until ResetAICodes replaces the array.
                if (id.AICode.StartsWith(strAICode))
                {
                    // The bounds are stored as passed, without comparing them to each other or to
                    // zero. If intMinLength is greater than intMaxLength, IsVariable still
                    // evaluates MinLength < MaxLength and reports false. For example,
                    // OverrideAICode("421", 12, 3) leaves 421 at 12..3 and not variable. Passing
                    // equal values, such as ("421", 5, 5), has the same effect as the fixed-length
                    // overload with 5.
                    id.MinLength = intMinLength;
                    // The order of the two assignments does not matter, because neither setter
                    // reads the other property. IsVariable is worked out again on every read from
                    // the current pair. Worked case: "8008" starts at 8..12 with IsVariable true.
                    // After OverrideAICode("8008", 8, 14) it stays variable, now with an upper
                    // bound of 14, and CodeLength is still 4 because the code string is untouched.
                    id.MaxLength = intMaxLength;
                }
            }
        }

        /// <summary>
        ///     Resets any overrides you may have set for this class
        /// </summary>
        public static void ResetAICodes()
        {
            // Restores the defaults by building a brand-new array of new objects, not by undoing
            // changes, so every override made through either OverrideAICode overload is dropped at
            // once. Objects in the old array are not touched: a reference to an entry taken before
            // the reset still shows the overridden lengths. Any later OverrideAICode call edits
            // only the new array. To keep a custom length across a reset, call the override again
            // afterwards. Calling this with no overrides in place just allocates an identical
            // table.
            Identifiers = LoadIdentifiers();
        }
        #endregion
        #region private constructors

        /// <summary>
        /// Private, so only code inside this class can create instances, and in the code shown that
        /// happens only in LoadIdentifiers. Outside code can read and replace entries in
        /// Identifiers, but cannot construct new ones. The values are copied into the properties as
        /// given, without checks. Table rows pass the code string first, then the minimum, then the
        /// maximum.
        /// </summary>
        private GS1ApplicationIdentifier(string strAICode, int intMinLength, int intMaxLength)
        {
            // AICode has only a getter, so this constructor assignment is the only time it is set.
            // The overrides change lengths but never the code, which keeps the prefix matching in
            // OverrideAICode stable from call to call. CodeLength reads this string's length on
            // demand, so "3100" yields 4 and "00" yields 2.
            AICode = strAICode;
            // MinLength starts at the table value. In the table it runs from 0, used by many
            // variable codes such as "10" and "90", up to 18, used by "00", "8006", "8017", "8018"
            // and "8026". The setter is private, so later changes come only through the
            // OverrideAICode methods.
            MinLength = intMinLength;
            // In the default table MaxLength is at least MinLength for every entry. That makes
            // IsVariable true exactly where the two differ, as with "10" at 0..20 or "253" at
            // 13..30, and false for fixed pairs such as "11" at 6..6. The largest maximum in the
            // table is 90, used by "91" through "99". Everything else tops out at 70 or below.
            MaxLength = intMaxLength;
        }

        #endregion

        #region private methods

        /// <summary>
        /// Builds the default table from scratch on every call. Both the static field initializer
        /// and ResetAICodes rely on this: they receive new objects, never ones an earlier override
        /// has changed. It takes no input and does nothing beyond allocating the array and its
        /// entries. Calling it directly, within this class, therefore has no effect on the current
        /// Identifiers array unless the result is assigned to it.
        /// </summary>
        private static GS1ApplicationIdentifier[] LoadIdentifiers()
        {
            // Each entry is a plain triple of code, minimum and maximum. Related codes are written
            // out one by one, not as ranges. As a result, each four-digit code in blocks such as
            // 3100 to 3695 or 3900 to 3959 is its own object and can be overridden alone;
            // OverrideAICode("3102", 7) changes only 3102. Entries appear in ascending string
            // order of their codes, with shorter codes placed by plain character comparison, such
            // as "37" between "3695" and "3900", and "710" between "7040" and "7230".
            return new[]
            {
                new GS1ApplicationIdentifier("00", 18, 18),
                new GS1ApplicationIdentifier("01", 14, 14),
                new GS1ApplicationIdentifier("02", 14, 14),
                new GS1ApplicationIdentifier("10", 0, 20),
                new GS1ApplicationIdentifier("11", 6, 6),
                new GS1ApplicationIdentifier("12", 6, 6),
                new GS1ApplicationIdentifier("13", 6, 6),
                new GS1ApplicationIdentifier("15", 6, 6),
                new GS1ApplicationIdentifier("16", 6, 6),
                new GS1ApplicationIdentifier("17", 6, 6),
                new GS1ApplicationIdentifier("20", 2, 2),
                new GS1ApplicationIdentifier("21", 0, 20),
                new GS1ApplicationIdentifier("22", 0, 20),
                new GS1ApplicationIdentifier("230", 0, 19),
                new GS1ApplicationIdentifier("231", 0, 19),
                new GS1ApplicationIdentifier("232", 0, 19),
                new GS1ApplicationIdentifier("233", 0, 19),
                new GS1ApplicationIdentifier("234", 0, 19),
                new GS1ApplicationIdentifier("235", 0, 19),
                new GS1ApplicationIdentifier("236", 0, 19),
                new GS1ApplicationIdentifier("237", 0, 19),
                new GS1ApplicationIdentifier("238", 0, 19),
                new GS1ApplicationIdentifier("239", 0, 19),
                new GS1ApplicationIdentifier("240", 0, 30),
                new GS1ApplicationIdentifier("241", 0, 30),
                new GS1ApplicationIdentifier("242", 0, 6),
                new GS1ApplicationIdentifier("243", 0, 20),
                new GS1ApplicationIdentifier("250", 0, 30),
                new GS1ApplicationIdentifier("251", 0, 30),
                new GS1ApplicationIdentifier("253", 13, 30),
                new GS1ApplicationIdentifier("254", 0, 20),
                new GS1ApplicationIdentifier("255", 13, 25),
                new GS1ApplicationIdentifier("30", 0, 8),
                new GS1ApplicationIdentifier("3100", 6, 6),
                new GS1ApplicationIdentifier("3101", 6, 6),
                new GS1ApplicationIdentifier("3102", 6, 6),
                new GS1ApplicationIdentifier("3103", 6, 6),
                new GS1ApplicationIdentifier("3104", 6, 6),
                new GS1ApplicationIdentifier("3105", 6, 6),
                new GS1ApplicationIdentifier("3110", 6, 6),
                new GS1ApplicationIdentifier("3111", 6, 6),
                new GS1ApplicationIdentifier("3112", 6, 6),
                new GS1ApplicationIdentifier("3113", 6, 6),
                new GS1ApplicationIdentifier("3114", 6, 6),
                new GS1ApplicationIdentifier("3115", 6, 6),
                new GS1ApplicationIdentifier("3120", 6, 6),
                new GS1ApplicationIdentifier("3121", 6, 6),
                new GS1ApplicationIdentifier("3122", 6, 6),
                new GS1ApplicationIdentifier("3123", 6, 6),
                new GS1ApplicationIdentifier("3124", 6, 6),
                new GS1ApplicationIdentifier("3125", 6, 6),
                new GS1ApplicationIdentifier("3130", 6, 6),
                new GS1ApplicationIdentifier("3131", 6, 6),
                new GS1ApplicationIdentifier("3132", 6, 6),
                new GS1ApplicationIdentifier("3133", 6, 6),
                new GS1ApplicationIdentifier("3134", 6, 6),
                new GS1ApplicationIdentifier("3135", 6, 6),
                new GS1ApplicationIdentifier("3140", 6, 6),
                new GS1ApplicationIdentifier("3141", 6, 6),
                new GS1ApplicationIdentifier("3142", 6, 6),
                new GS1ApplicationIdentifier("3143", 6, 6),
                new GS1ApplicationIdentifier("3144", 6, 6),
                new GS1ApplicationIdentifier("3145", 6, 6),
                new GS1ApplicationIdentifier("3150", 6, 6),
                new GS1ApplicationIdentifier("3151", 6, 6),
                new GS1ApplicationIdentifier("3152", 6, 6),
                new GS1ApplicationIdentifier("3153", 6, 6),
                new GS1ApplicationIdentifier("3154", 6, 6),
                new GS1ApplicationIdentifier("3155", 6, 6),
                new GS1ApplicationIdentifier("3160", 6, 6),
                new GS1ApplicationIdentifier("3161", 6, 6),
                new GS1ApplicationIdentifier("3162", 6, 6),
                new GS1ApplicationIdentifier("3163", 6, 6),
                new GS1ApplicationIdentifier("3164", 6, 6),
                new GS1ApplicationIdentifier("3165", 6, 6),
                new GS1ApplicationIdentifier("3200", 6, 6),
                new GS1ApplicationIdentifier("3201", 6, 6),
                new GS1ApplicationIdentifier("3202", 6, 6),
                new GS1ApplicationIdentifier("3203", 6, 6),
                new GS1ApplicationIdentifier("3204", 6, 6),
                new GS1ApplicationIdentifier("3205", 6, 6),
                new GS1ApplicationIdentifier("3210", 6, 6),
                new GS1ApplicationIdentifier("3211", 6, 6),
                new GS1ApplicationIdentifier("3212", 6, 6),
                new GS1ApplicationIdentifier("3213", 6, 6),
                new GS1ApplicationIdentifier("3214", 6, 6),
                new GS1ApplicationIdentifier("3215", 6, 6),
                new GS1ApplicationIdentifier("3220", 6, 6),
                new GS1ApplicationIdentifier("3221", 6, 6),
                new GS1ApplicationIdentifier("3222", 6, 6),
                new GS1ApplicationIdentifier("3223", 6, 6),
                new GS1ApplicationIdentifier("3224", 6, 6),
                new GS1ApplicationIdentifier("3225", 6, 6),
                new GS1ApplicationIdentifier("3230", 6, 6),
                new GS1ApplicationIdentifier("3231", 6, 6),
                new GS1ApplicationIdentifier("3232", 6, 6),
                new GS1ApplicationIdentifier("3233", 6, 6),
                new GS1ApplicationIdentifier("3234", 6, 6),
                new GS1ApplicationIdentifier("3235", 6, 6),
                new GS1ApplicationIdentifier("3240", 6, 6),
                new GS1ApplicationIdentifier("3241", 6, 6),
                new GS1ApplicationIdentifier("3242", 6, 6),
                new GS1ApplicationIdentifier("3243", 6, 6),
                new GS1ApplicationIdentifier("3244", 6, 6),
                new GS1ApplicationIdentifier("3245", 6, 6),
                new GS1ApplicationIdentifier("3250", 6, 6),
                new GS1ApplicationIdentifier("3251", 6, 6),
                new GS1ApplicationIdentifier("3252", 6, 6),
                new GS1ApplicationIdentifier("3253", 6, 6),
                new GS1ApplicationIdentifier("3254", 6, 6),
                new GS1ApplicationIdentifier("3255", 6, 6),
                new GS1ApplicationIdentifier("3260", 6, 6),
                new GS1ApplicationIdentifier("3261", 6, 6),
                new GS1ApplicationIdentifier("3262", 6, 6),
                new GS1ApplicationIdentifier("3263", 6, 6),
                new GS1ApplicationIdentifier("3264", 6, 6),
                new GS1ApplicationIdentifier("3265", 6, 6),
                new GS1ApplicationIdentifier("3270", 6, 6),
                new GS1ApplicationIdentifier("3271", 6, 6),
                new GS1ApplicationIdentifier("3272", 6, 6),
                new GS1ApplicationIdentifier("3273", 6, 6),
                new GS1ApplicationIdentifier("3274", 6, 6),
                new GS1ApplicationIdentifier("3275", 6, 6),
                new GS1ApplicationIdentifier("3280", 6, 6),
                new GS1ApplicationIdentifier("3281", 6, 6),
                new GS1ApplicationIdentifier("3282", 6, 6),
                new GS1ApplicationIdentifier("3283", 6, 6),
                new GS1ApplicationIdentifier("3284", 6, 6),
                new GS1ApplicationIdentifier("3285", 6, 6),
                new GS1ApplicationIdentifier("3290", 6, 6),
                new GS1ApplicationIdentifier("3291", 6, 6),
                new GS1ApplicationIdentifier("3292", 6, 6),
                new GS1ApplicationIdentifier("3293", 6, 6),
                new GS1ApplicationIdentifier("3294", 6, 6),
                new GS1ApplicationIdentifier("3295", 6, 6),
                new GS1ApplicationIdentifier("3300", 6, 6),
                new GS1ApplicationIdentifier("3301", 6, 6),
                new GS1ApplicationIdentifier("3302", 6, 6),
                new GS1ApplicationIdentifier("3303", 6, 6),
                new GS1ApplicationIdentifier("3304", 6, 6),
                new GS1ApplicationIdentifier("3305", 6, 6),
                new GS1ApplicationIdentifier("3310", 6, 6),
                new GS1ApplicationIdentifier("3311", 6, 6),
                new GS1ApplicationIdentifier("3312", 6, 6),
                new GS1ApplicationIdentifier("3313", 6, 6),
                new GS1ApplicationIdentifier("3314", 6, 6),
                new GS1ApplicationIdentifier("3315", 6, 6),
                new GS1ApplicationIdentifier("3320", 6, 6),
                new GS1ApplicationIdentifier("3321", 6, 6),
                new GS1ApplicationIdentifier("3322", 6, 6),
                new GS1ApplicationIdentifier("3323", 6, 6),
                new GS1ApplicationIdentifier("3324", 6, 6),
                new GS1ApplicationIdentifier("3325", 6, 6),
                new GS1ApplicationIdentifier("3330", 6, 6),
                new GS1ApplicationIdentifier("3331", 6, 6),
                new GS1ApplicationIdentifier("3332", 6, 6),
                new GS1ApplicationIdentifier("3333", 6, 6),
                new GS1ApplicationIdentifier("3334", 6, 6),
                new GS1ApplicationIdentifier("3335", 6, 6),
                new GS1ApplicationIdentifier("3340", 6, 6),
                new GS1ApplicationIdentifier("3341", 6, 6),
                new GS1ApplicationIdentifier("3342", 6, 6),
                new GS1ApplicationIdentifier("3343", 6, 6),
                new GS1ApplicationIdentifier("3344", 6, 6),
                new GS1ApplicationIdentifier("3345", 6, 6),
                new GS1ApplicationIdentifier("3350", 6, 6),
                new GS1ApplicationIdentifier("3351", 6, 6),
                new GS1ApplicationIdentifier("3352", 6, 6),
                new GS1ApplicationIdentifier("3353", 6, 6),
                new GS1ApplicationIdentifier("3354", 6, 6),
                new GS1ApplicationIdentifier("3355", 6, 6),
                new GS1ApplicationIdentifier("3360", 6, 6),
                new GS1ApplicationIdentifier("3361", 6, 6),
                new GS1ApplicationIdentifier("3362", 6, 6),
                new GS1ApplicationIdentifier("3363", 6, 6),
                new GS1ApplicationIdentifier("3364", 6, 6),
                new GS1ApplicationIdentifier("3365", 6, 6),
                new GS1ApplicationIdentifier("3370", 6, 6),
                new GS1ApplicationIdentifier("3371", 6, 6),
                new GS1ApplicationIdentifier("3372", 6, 6),
                new GS1ApplicationIdentifier("3373", 6, 6),
                new GS1ApplicationIdentifier("3374", 6, 6),
                new GS1ApplicationIdentifier("3375", 6, 6),
                new GS1ApplicationIdentifier("3400", 6, 6),
                new GS1ApplicationIdentifier("3401", 6, 6),
                new GS1ApplicationIdentifier("3402", 6, 6),
                new GS1ApplicationIdentifier("3403", 6, 6),
                new GS1ApplicationIdentifier("3404", 6, 6),
                new GS1ApplicationIdentifier("3405", 6, 6),
                new GS1ApplicationIdentifier("3410", 6, 6),
                new GS1ApplicationIdentifier("3411", 6, 6),
                new GS1ApplicationIdentifier("3412", 6, 6),
                new GS1ApplicationIdentifier("3413", 6, 6),
                new GS1ApplicationIdentifier("3414", 6, 6),
                new GS1ApplicationIdentifier("3415", 6, 6),
                new GS1ApplicationIdentifier("3420", 6, 6),
                new GS1ApplicationIdentifier("3421", 6, 6),
                new GS1ApplicationIdentifier("3422", 6, 6),
                new GS1ApplicationIdentifier("3423", 6, 6),
                new GS1ApplicationIdentifier("3424", 6, 6),
                new GS1ApplicationIdentifier("3425", 6, 6),
                new GS1ApplicationIdentifier("3430", 6, 6),
                new GS1ApplicationIdentifier("3431", 6, 6),
                new GS1ApplicationIdentifier("3432", 6, 6),
                new GS1ApplicationIdentifier("3433", 6, 6),
                new GS1ApplicationIdentifier("3434", 6, 6),
                new GS1ApplicationIdentifier("3435", 6, 6),
                new GS1ApplicationIdentifier("3440", 6, 6),
                new GS1ApplicationIdentifier("3441", 6, 6),
                new GS1ApplicationIdentifier("3442", 6, 6),
                new GS1ApplicationIdentifier("3443", 6, 6),
                new GS1ApplicationIdentifier("3444", 6, 6),
                new GS1ApplicationIdentifier("3445", 6, 6),
                new GS1ApplicationIdentifier("3450", 6, 6),
                new GS1ApplicationIdentifier("3451", 6, 6),
                new GS1ApplicationIdentifier("3452", 6, 6),
                new GS1ApplicationIdentifier("3453", 6, 6),
                new GS1ApplicationIdentifier("3454", 6, 6),
                new GS1ApplicationIdentifier("3455", 6, 6),
                new GS1ApplicationIdentifier("3460", 6, 6),
                new GS1ApplicationIdentifier("3461", 6, 6),
                new GS1ApplicationIdentifier("3462", 6, 6),
                new GS1ApplicationIdentifier("3463", 6, 6),
                new GS1ApplicationIdentifier("3464", 6, 6),
                new GS1ApplicationIdentifier("3465", 6, 6),
                new GS1ApplicationIdentifier("3470", 6, 6),
                new GS1ApplicationIdentifier("3471", 6, 6),
                new GS1ApplicationIdentifier("3472", 6, 6),
                new GS1ApplicationIdentifier("3473", 6, 6),
                new GS1ApplicationIdentifier("3474", 6, 6),
                new GS1ApplicationIdentifier("3475", 6, 6),
                new GS1ApplicationIdentifier("3480", 6, 6),
                new GS1ApplicationIdentifier("3481", 6, 6),
                new GS1ApplicationIdentifier("3482", 6, 6),
                new GS1ApplicationIdentifier("3483", 6, 6),
                new GS1ApplicationIdentifier("3484", 6, 6),
                new GS1ApplicationIdentifier("3485", 6, 6),
                new GS1ApplicationIdentifier("3490", 6, 6),
                new GS1ApplicationIdentifier("3491", 6, 6),
                new GS1ApplicationIdentifier("3492", 6, 6),
                new GS1ApplicationIdentifier("3493", 6, 6),
                new GS1ApplicationIdentifier("3494", 6, 6),
                new GS1ApplicationIdentifier("3495", 6, 6),
                new GS1ApplicationIdentifier("3500", 6, 6),
                new GS1ApplicationIdentifier("3501", 6, 6),
                new GS1ApplicationIdentifier("3502", 6, 6),
                new GS1ApplicationIdentifier("3503", 6, 6),
                new GS1ApplicationIdentifier("3504", 6, 6),
                new GS1ApplicationIdentifier("3505", 6, 6),
                new GS1ApplicationIdentifier("3510", 6, 6),
                new GS1ApplicationIdentifier("3511", 6, 6),
                new GS1ApplicationIdentifier("3512", 6, 6),
                new GS1ApplicationIdentifier("3513", 6, 6),
                new GS1ApplicationIdentifier("3514", 6, 6),
                new GS1ApplicationIdentifier("3515", 6, 6),
                new GS1ApplicationIdentifier("3520", 6, 6),
                new GS1ApplicationIdentifier("3521", 6, 6),
                new GS1ApplicationIdentifier("3522", 6, 6),
                new GS1ApplicationIdentifier("3523", 6, 6),
                new GS1ApplicationIdentifier("3524", 6, 6),
                new GS1ApplicationIdentifier("3525", 6, 6),
                new GS1ApplicationIdentifier("3530", 6, 6),
                new GS1ApplicationIdentifier("3531", 6, 6),
                new GS1ApplicationIdentifier("3532", 6, 6),
                new GS1ApplicationIdentifier("3533", 6, 6),
                new GS1ApplicationIdentifier("3534", 6, 6),
                new GS1ApplicationIdentifier("3535", 6, 6),
                new GS1ApplicationIdentifier("3540", 6, 6),
                new GS1ApplicationIdentifier("3541", 6, 6),
                new GS1ApplicationIdentifier("3542", 6, 6),
                new GS1ApplicationIdentifier("3543", 6, 6),
                new GS1ApplicationIdentifier("3544", 6, 6),
                new GS1ApplicationIdentifier("3545", 6, 6),
                new GS1ApplicationIdentifier("3550", 6, 6),
                new GS1ApplicationIdentifier("3551", 6, 6),
                new GS1ApplicationIdentifier("3552", 6, 6),
                new GS1ApplicationIdentifier("3553", 6, 6),
                new GS1ApplicationIdentifier("3554", 6, 6),
                new GS1ApplicationIdentifier("3555", 6, 6),
                new GS1ApplicationIdentifier("3560", 6, 6),
                new GS1ApplicationIdentifier("3561", 6, 6),
                new GS1ApplicationIdentifier("3562", 6, 6),
                new GS1ApplicationIdentifier("3563", 6, 6),
                new GS1ApplicationIdentifier("3564", 6, 6),
                new GS1ApplicationIdentifier("3565", 6, 6),
                new GS1ApplicationIdentifier("3570", 6, 6),
                new GS1ApplicationIdentifier("3571", 6, 6),
                new GS1ApplicationIdentifier("3572", 6, 6),
                new GS1ApplicationIdentifier("3573", 6, 6),
                new GS1ApplicationIdentifier("3574", 6, 6),
                new GS1ApplicationIdentifier("3575", 6, 6),
                new GS1ApplicationIdentifier("3600", 6, 6),
                new GS1ApplicationIdentifier("3601", 6, 6),
                new GS1ApplicationIdentifier("3602", 6, 6),
                new GS1ApplicationIdentifier("3603", 6, 6),
                new GS1ApplicationIdentifier("3604", 6, 6),
                new GS1ApplicationIdentifier("3605", 6, 6),
                new GS1ApplicationIdentifier("3610", 6, 6),
                new GS1ApplicationIdentifier("3611", 6, 6),
                new GS1ApplicationIdentifier("3612", 6, 6),
                new GS1ApplicationIdentifier("3613", 6, 6),
                new GS1ApplicationIdentifier("3614", 6, 6),
                new GS1ApplicationIdentifier("3615", 6, 6),
                new GS1ApplicationIdentifier("3620", 6, 6),
                new GS1ApplicationIdentifier("3621", 6, 6),
                new GS1ApplicationIdentifier("3622", 6, 6),
                new GS1ApplicationIdentifier("3623", 6, 6),
                new GS1ApplicationIdentifier("3624", 6, 6),
                new GS1ApplicationIdentifier("3625", 6, 6),
                new GS1ApplicationIdentifier("3630", 6, 6),
                new GS1ApplicationIdentifier("3631", 6, 6),
                new GS1ApplicationIdentifier("3632", 6, 6),
                new GS1ApplicationIdentifier("3633", 6, 6),
                new GS1ApplicationIdentifier("3634", 6, 6),
                new GS1ApplicationIdentifier("3635", 6, 6),
                new GS1ApplicationIdentifier("3640", 6, 6),
                new GS1ApplicationIdentifier("3641", 6, 6),
                new GS1ApplicationIdentifier("3642", 6, 6),
                new GS1ApplicationIdentifier("3643", 6, 6),
                new GS1ApplicationIdentifier("3644", 6, 6),
                new GS1ApplicationIdentifier("3645", 6, 6),
                new GS1ApplicationIdentifier("3650", 6, 6),
                new GS1ApplicationIdentifier("3651", 6, 6),
                new GS1ApplicationIdentifier("3652", 6, 6),
                new GS1ApplicationIdentifier("3653", 6, 6),
                new GS1ApplicationIdentifier("3654", 6, 6),
                new GS1ApplicationIdentifier("3655", 6, 6),
                new GS1ApplicationIdentifier("3660", 6, 6),
                new GS1ApplicationIdentifier("3661", 6, 6),
                new GS1ApplicationIdentifier("3662", 6, 6),
                new GS1ApplicationIdentifier("3663", 6, 6),
                new GS1ApplicationIdentifier("3664", 6, 6),
                new GS1ApplicationIdentifier("3665", 6, 6),
                new GS1ApplicationIdentifier("3670", 6, 6),
                new GS1ApplicationIdentifier("3671", 6, 6),
                new GS1ApplicationIdentifier("3672", 6, 6),
                new GS1ApplicationIdentifier("3673", 6, 6),
                new GS1ApplicationIdentifier("3674", 6, 6),
                new GS1ApplicationIdentifier("3675", 6, 6),
                new GS1ApplicationIdentifier("3680", 6, 6),
                new GS1ApplicationIdentifier("3681", 6, 6),
                new GS1ApplicationIdentifier("3682", 6, 6),
                new GS1ApplicationIdentifier("3683", 6, 6),
                new GS1ApplicationIdentifier("3684", 6, 6),
                new GS1ApplicationIdentifier("3685", 6, 6),
                new GS1ApplicationIdentifier("3690", 6, 6),
                new GS1ApplicationIdentifier("3691", 6, 6),
                new GS1ApplicationIdentifier("3692", 6, 6),
                new GS1ApplicationIdentifier("3693", 6, 6),
                new GS1ApplicationIdentifier("3694", 6, 6),
                new GS1ApplicationIdentifier("3695", 6, 6),
                new GS1ApplicationIdentifier("37", 0, 8),
                new GS1ApplicationIdentifier("3900", 0, 15),
                new GS1ApplicationIdentifier("3901", 0, 15),
                new GS1ApplicationIdentifier("3902", 0, 15),
                new GS1ApplicationIdentifier("3903", 0, 15),
                new GS1ApplicationIdentifier("3904", 0, 15),
                new GS1ApplicationIdentifier("3905", 0, 15),
                new GS1ApplicationIdentifier("3906", 0, 15),
                new GS1ApplicationIdentifier("3907", 0, 15),
                new GS1ApplicationIdentifier("3908", 0, 15),
                new GS1ApplicationIdentifier("3909", 0, 15),
                new GS1ApplicationIdentifier("3910", 3, 18),
                new GS1ApplicationIdentifier("3911", 3, 18),
                new GS1ApplicationIdentifier("3912", 3, 18),
                new GS1ApplicationIdentifier("3913", 3, 18),
                new GS1ApplicationIdentifier("3914", 3, 18),
                new GS1ApplicationIdentifier("3915", 3, 18),
                new GS1ApplicationIdentifier("3916", 3, 18),
                new GS1ApplicationIdentifier("3917", 3, 18),
                new GS1ApplicationIdentifier("3918", 3, 18),
                new GS1ApplicationIdentifier("3919", 3, 18),
                new GS1ApplicationIdentifier("3920", 0, 15),
                new GS1ApplicationIdentifier("3921", 0, 15),
                new GS1ApplicationIdentifier("3922", 0, 15),
                new GS1ApplicationIdentifier("3923", 0, 15),
                new GS1ApplicationIdentifier("3924", 0, 15),
                new GS1ApplicationIdentifier("3925", 0, 15),
                new GS1ApplicationIdentifier("3926", 0, 15),
                new GS1ApplicationIdentifier("3927", 0, 15),
                new GS1ApplicationIdentifier("3928", 0, 15),
                new GS1ApplicationIdentifier("3929", 0, 15),
                new GS1ApplicationIdentifier("3930", 3, 18),
                new GS1ApplicationIdentifier("3931", 3, 18),
                new GS1ApplicationIdentifier("3932", 3, 18),
                new GS1ApplicationIdentifier("3933", 3, 18),
                new GS1ApplicationIdentifier("3934", 3, 18),
                new GS1ApplicationIdentifier("3935", 3, 18),
                new GS1ApplicationIdentifier("3936", 3, 18),
                new GS1ApplicationIdentifier("3937", 3, 18),
                new GS1ApplicationIdentifier("3938", 3, 18),
                new GS1ApplicationIdentifier("3939", 3, 18),
                new GS1ApplicationIdentifier("3940", 4, 4),
                new GS1ApplicationIdentifier("3941", 4, 4),
                new GS1ApplicationIdentifier("3942", 4, 4),
                new GS1ApplicationIdentifier("3943", 4, 4),
                new GS1ApplicationIdentifier("3950", 6, 6),
                new GS1ApplicationIdentifier("3951", 6, 6),
                new GS1ApplicationIdentifier("3952", 6, 6),
                new GS1ApplicationIdentifier("3953", 6, 6),
                new GS1ApplicationIdentifier("3954", 6, 6),
                new GS1ApplicationIdentifier("3955", 6, 6),
                new GS1ApplicationIdentifier("3956", 6, 6),
                new GS1ApplicationIdentifier("3957", 6, 6),
                new GS1ApplicationIdentifier("3958", 6, 6),
                new GS1ApplicationIdentifier("3959", 6, 6),
                new GS1ApplicationIdentifier("400", 0, 30),
                new GS1ApplicationIdentifier("401", 0, 30),
                new GS1ApplicationIdentifier("402", 17, 17),
                new GS1ApplicationIdentifier("403", 0, 30),
                new GS1ApplicationIdentifier("410", 13, 13),
                new GS1ApplicationIdentifier("411", 13, 13),
                new GS1ApplicationIdentifier("412", 13, 13),
                new GS1ApplicationIdentifier("413", 13, 13),
                new GS1ApplicationIdentifier("414", 13, 13),
                new GS1ApplicationIdentifier("415", 13, 13),
                new GS1ApplicationIdentifier("416", 13, 13),
                new GS1ApplicationIdentifier("417", 13, 13),
                new GS1ApplicationIdentifier("420", 0, 20),
                new GS1ApplicationIdentifier("421", 3, 12),
                new GS1ApplicationIdentifier("422", 3, 3),
                new GS1ApplicationIdentifier("423", 3, 15),
                new GS1ApplicationIdentifier("424", 3, 3),
                new GS1ApplicationIdentifier("425", 3, 15),
                new GS1ApplicationIdentifier("426", 3, 3),
                new GS1ApplicationIdentifier("427", 0, 3),
                new GS1ApplicationIdentifier("4300", 0, 35),
                new GS1ApplicationIdentifier("4301", 0, 35),
                new GS1ApplicationIdentifier("4302", 0, 70),
                new GS1ApplicationIdentifier("4303", 0, 70),
                new GS1ApplicationIdentifier("4304", 0, 70),
                new GS1ApplicationIdentifier("4305", 0, 70),
                new GS1ApplicationIdentifier("4306", 0, 70),
                new GS1ApplicationIdentifier("4307", 2, 2),
                new GS1ApplicationIdentifier("4308", 0, 30),
                new GS1ApplicationIdentifier("4310", 0, 35),
                new GS1ApplicationIdentifier("4311", 0, 35),
                new GS1ApplicationIdentifier("4312", 0, 70),
                new GS1ApplicationIdentifier("4313", 0, 70),
                new GS1ApplicationIdentifier("4314", 0, 70),
                new GS1ApplicationIdentifier("4315", 0, 70),
                new GS1ApplicationIdentifier("4316", 0, 70),
                new GS1ApplicationIdentifier("4317", 2, 2),
                new GS1ApplicationIdentifier("4318", 0, 20),
                new GS1ApplicationIdentifier("4319", 0, 30),
                new GS1ApplicationIdentifier("4320", 0, 35),
                new GS1ApplicationIdentifier("4321", 1, 1),
                new GS1ApplicationIdentifier("4322", 1, 1),
                new GS1ApplicationIdentifier("4323", 1, 1),
                new GS1ApplicationIdentifier("4324", 10, 10),
                new GS1ApplicationIdentifier("4325", 10, 10),
                new GS1ApplicationIdentifier("4326", 6, 6),
                new GS1ApplicationIdentifier("7001", 13, 13),
                new GS1ApplicationIdentifier("7002", 0, 30),
                new GS1ApplicationIdentifier("7003", 10, 10),
                new GS1ApplicationIdentifier("7004", 0, 4),
                new GS1ApplicationIdentifier("7005", 0, 12),
                new GS1ApplicationIdentifier("7006", 6, 6),
                new GS1ApplicationIdentifier("7007", 6, 12),
                new GS1ApplicationIdentifier("7008", 0, 3),
                new GS1ApplicationIdentifier("7009", 0, 10),
                new GS1ApplicationIdentifier("7010", 0, 2),
                new GS1ApplicationIdentifier("7020", 0, 20),
                new GS1ApplicationIdentifier("7021", 0, 20),
                new GS1ApplicationIdentifier("7022", 0, 20),
                new GS1ApplicationIdentifier("7023", 0, 30),
                new GS1ApplicationIdentifier("7030", 3, 30),
                new GS1ApplicationIdentifier("7031", 3, 30),
                new GS1ApplicationIdentifier("7032", 3, 30),
                new GS1ApplicationIdentifier("7033", 3, 30),
                new GS1ApplicationIdentifier("7034", 3, 30),
                new GS1ApplicationIdentifier("7035", 3, 30),
                new GS1ApplicationIdentifier("7036", 3, 30),
                new GS1ApplicationIdentifier("7037", 3, 30),
                new GS1ApplicationIdentifier("7038", 3, 30),
                new GS1ApplicationIdentifier("7039", 3, 30),
                new GS1ApplicationIdentifier("7040", 4, 4),
                new GS1ApplicationIdentifier("710", 0, 20),
                new GS1ApplicationIdentifier("711", 0, 20),
                new GS1ApplicationIdentifier("712", 0, 20),
                new GS1ApplicationIdentifier("713", 0, 20),
                new GS1ApplicationIdentifier("714", 0, 20),
                new GS1ApplicationIdentifier("7230", 2, 30),
                new GS1ApplicationIdentifier("7231", 2, 30),
                new GS1ApplicationIdentifier("7232", 2, 30),
                new GS1ApplicationIdentifier("7233", 2, 30),
                new GS1ApplicationIdentifier("7234", 2, 30),
                new GS1ApplicationIdentifier("7235", 2, 30),
                new GS1ApplicationIdentifier("7236", 2, 30),
                new GS1ApplicationIdentifier("7237", 2, 30),
                new GS1ApplicationIdentifier("7238", 2, 30),
                new GS1ApplicationIdentifier("7239", 2, 30),
                new GS1ApplicationIdentifier("7240", 0, 20),
                new GS1ApplicationIdentifier("8001", 14, 14),
                new GS1ApplicationIdentifier("8002", 0, 20),
                new GS1ApplicationIdentifier("8003", 14, 30),
                new GS1ApplicationIdentifier("8004", 0, 30),
                new GS1ApplicationIdentifier("8005", 6, 6),
                new GS1ApplicationIdentifier("8006", 18, 18),
                new GS1ApplicationIdentifier("8007", 0, 34),
                new GS1ApplicationIdentifier("8008", 8, 12),
                new GS1ApplicationIdentifier("8009", 0, 50),
                new GS1ApplicationIdentifier("8010", 0, 30),
                new GS1ApplicationIdentifier("8011", 0, 12),
                new GS1ApplicationIdentifier("8012", 0, 20),
                new GS1ApplicationIdentifier("8013", 0, 25),
                new GS1ApplicationIdentifier("8017", 18, 18),
                new GS1ApplicationIdentifier("8018", 18, 18),
                new GS1ApplicationIdentifier("8019", 0, 10),
                new GS1ApplicationIdentifier("8020", 0, 25),
                new GS1ApplicationIdentifier("8026", 18, 18),
                new GS1ApplicationIdentifier("8110", 0, 70),
                new GS1ApplicationIdentifier("8111", 4, 4),
                new GS1ApplicationIdentifier("8112", 0, 70),
                new GS1ApplicationIdentifier("8200", 0, 70),
                new GS1ApplicationIdentifier("90", 0, 30),
                new GS1ApplicationIdentifier("91", 0, 90),
                new GS1ApplicationIdentifier("92", 0, 90),
                new GS1ApplicationIdentifier("93", 0, 90),
                new GS1ApplicationIdentifier("94", 0, 90),
                new GS1ApplicationIdentifier("95", 0, 90),
                new GS1ApplicationIdentifier("96", 0, 90),
                new GS1ApplicationIdentifier("97", 0, 90),
                new GS1ApplicationIdentifier("98", 0, 90),
                new GS1ApplicationIdentifier("99", 0, 90)
            };
        }

        #endregion
    }
}
