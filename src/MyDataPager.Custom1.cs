/*
 * Holds small data holders for filter and group settings, extension methods that combine
 * predicates, and a fixed palette of named colors. The And and Or extensions wrap two existing
 * predicates in a new one, so filters can be chained step by step into a single test.
 * AllMyColorsList fills itself with color entries whenever it is constructed. These types share no
 * state.
 */
namespace MyDataPager
{
    using System;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Collections.Generic;

    /// <summary>
    /// Plain property bag with no checks; nothing here ties FilterCount to MyPredicate or FieldStr,
    /// so any consistency between them depends on the code that fills it.
    /// </summary>
    internal class FilterDetails
    {
        public int FilterCount { get; set; }
        public Predicate<object> MyPredicate { get; set; }
        public string FieldStr { get; set; }
    }

    /// <summary>
    /// Two unvalidated strings; either may be null.
    /// </summary>
    internal class GroupDetails
    {
        public string GroupFieldName { get; set; }
        public string GroupFieldDesc { get; set; }
    }

    public static class PredicateExtensions
    {
        /// <summary>
        /// Builds a new delegate and leaves both inputs unchanged; both are called on every
        /// evaluation, and newPredicate runs only when original returns true. A null input is not
        /// detected here and throws NullReferenceException only when the combined predicate is
        /// invoked.
        /// </summary>
        public static Predicate<T> And<T>(this Predicate<T> original, Predicate<T> newPredicate)
        {
            return t => original(t) && newPredicate(t);
        }

        /// <summary>
        /// Same lazy composition with ||: newPredicate runs only when original returns false, so an
        /// item accepted by original never reaches the second test.
        /// </summary>
        public static Predicate<T> Or<T>(this Predicate<T> original, Predicate<T> newPredicate)
        {
            return t => original(t) || newPredicate(t);
        }
    }

    /// <summary>
    /// MyColorCode is a #AARRGGBB hex string; MyTextColor stays null unless an entry sets it.
    /// </summary>
    public class MyColor
    {
        public string MyColorName { get; set; }
        public string MyColorCode { get; set; }
        public string MyTextColor { get; set; }
        public byte MyId { get; set; }
    }

    /// <summary>
    /// Every instance builds its own list in Add order. The MyId values are not ascending, so an
    /// entry's list index differs from its MyId.
    /// </summary>
    public class AllMyColorsList : List<MyColor>
    {
        public AllMyColorsList()
        {
            // The first hex pair is alpha: 00 here means fully transparent, while FF in most
            // entries means fully opaque.
            Add(new MyColor { MyId = 135, MyColorName = "Transparent", MyColorCode = "#00FFFFFF" });
            Add(new MyColor { MyId = 139, MyColorName = "White", MyColorCode = "#FFFFFFFF" });
            Add(new MyColor { MyId = 61, MyColorName = "Lavender", MyColorCode = "#FFE6E6FA" });
            Add(new MyColor { MyId = 67, MyColorName = "LightCyan", MyColorCode = "#FFE0FFFF" });
            Add(new MyColor { MyId = 65, MyColorName = "LightBlue", MyColorCode = "#FFADD8E6" });
            Add(new MyColor { MyId = 104, MyColorName = "PaleGoldenrod", MyColorCode = "#FFEEE8AA" });
            Add(new MyColor { MyId = 28, MyColorName = "DarkKhaki", MyColorCode = "#FFBDB76B" });
            Add(new MyColor { MyId = 121, MyColorName = "SeaGreen", MyColorCode = "#FF2E8B57" });
            Add(new MyColor { MyId = 124, MyColorName = "Silver", MyColorCode = "#FFC0C0C0" });
            Add(new MyColor { MyId = 3, MyColorName = "AntiqueWhite", MyColorCode = "#FFFAEBD7" });
            Add(new MyColor { MyId = 14, MyColorName = "BurlyWood", MyColorCode = "#FFDEB887" });
            Add(new MyColor { MyId = 116, MyColorName = "RosyBrown", MyColorCode = "#FFBC8F8F" });
            Add(new MyColor { MyId = 123, MyColorName = "Sienna", MyColorCode = "#FFA0522D" });
            Add(new MyColor { MyId = 111, MyColorName = "Pink", MyColorCode = "#FFFFC0CB" });
            Add(new MyColor { MyId = 107, MyColorName = "PaleVioletRed", MyColorCode = "#FFDB7093" });
            Add(new MyColor { MyId = 91, MyColorName = "MediumVioletRed", MyColorCode = "#FFC71585" });
            Add(new MyColor { MyId = 130, MyColorName = "SteelBlue", MyColorCode = "#FF4682B4" });
            Add(new MyColor { MyId = 41, MyColorName = "DeepSkyBlue", MyColorCode = "#FF00BFFF" });
            Add(new MyColor { MyId = 132, MyColorName = "Teal", MyColorCode = "#FF008080" });
            Add(new MyColor { MyId = 38, MyColorName = "DarkTurquoise", MyColorCode = "#FF00CED1" });
            Add(new MyColor { MyId = 51, MyColorName = "Goldenrod", MyColorCode = "#FFDAA520" });
            Add(new MyColor { MyId = 50, MyColorName = "Gold", MyColorCode = "#FFFFD700" });
            Add(new MyColor { MyId = 102, MyColorName = "OrangeRed", MyColorCode = "#FFFF4500" });
            Add(new MyColor { MyId = 21, MyColorName = "Crimson", MyColorCode = "#FFDC143C" });
            // Only this entry and the next two set MyTextColor; all other entries leave it null,
            // so consumers need their own fallback.
            Add(new MyColor { MyId = 33, MyColorName = "DarkRed", MyColorCode = "#FF8B0000", MyTextColor = "#FFA9A9A9" });
            Add(new MyColor { MyId = 36, MyColorName = "DarkSlateBlue", MyColorCode = "#FF483D8B", MyTextColor = "#FFA9A9A9" });
            Add(new MyColor { MyId = 9, MyColorName = "Black", MyColorCode = "#FF000000", MyTextColor = "#FFA9A9A9" });
            // Alpha AA (170 of 255) makes this the only partly transparent entry.
            Add(new MyColor { MyId = 1, MyColorName = "Default", MyColorCode = "#AAEAEFF4" });
        }
    }
}
