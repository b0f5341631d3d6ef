using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Xml;

namespace Callerel.DataBatcherModuleItf
{
	/// <summary>
	///		General-purpose utility routines.
	/// </summary>
	public sealed class Helper
	{

        // SECTION 1. Public static (shared) routines.

        /// <summary>
        ///		Converts a string to a bool value.
        /// </summary>
        /// <param name="text">
        ///		The string to convert.
        /// </param>
        /// <returns>
        ///		The bool value.
        /// </returns>
		/// <exception cref="ArgumentNullException">
		///		The string <paramref name="text"/> is null.
		/// </exception>
		public static bool StringToBool (string text)
		{
            // A null value is an error here, unlike StringToInt32, which returns its default for
            // null.
            if (text == null) {
                throw new ArgumentNullException("text");
            }
            // Trim leading and trailing whitespace and convert to lower-case
            // invariant culture.
            text = text.Trim();
            // Matching ignores case and surrounding spaces, so " TRUE " gives true. Any other
            // text, such as "yes", gives false, with no error.
            text = text.ToLowerInvariant();
            // Process the string.
            switch (text) {
                case "1":
                    return true;
                case "0":
                    return false;
                case "true":
                    return true;
                case "false":
                    return false;
                default:
                    return false;
            }
        }

        /// <summary>
        ///		Converts a string to a bool value.
        /// </summary>
        /// <param name="text">
        ///		The string to convert.
        /// </param>
        /// <param name="defaultValue">
        ///		Default value to return if <paramref name="text"/> is not recognized.
        /// </param>
        /// <returns>
        ///		The bool value.
        /// </returns>
		/// <exception cref="ArgumentNullException">
		///		The string <paramref name="text"/> is null.
		/// </exception>
		public static bool StringToBool (string text, bool defaultValue)
		{
            if (text == null) {
                throw new ArgumentNullException("text");
            }
            // Trim leading and trailing whitespace and convert to lower-case
            // invariant culture.
            text = text.Trim();
            text = text.ToLowerInvariant();
            // Process the string.
            switch (text) {
                case "1":
                    return true;
                case "0":
                    return false;
                case "true":
                    return true;
                case "false":
                    return false;
                default:
                    // Unrecognised text, including an empty or all-blank string, gives the
                    // caller's default instead of false.
                    return defaultValue;
            }
        }

        /// <summary>
        ///		Converts a string to an integer.
        /// </summary>
        /// <param name="text">
        ///		The string to convert.
        /// </param>
        /// <param name="defaultValue">
        ///		Default value to return if <paramref name="text"/> is null or invalid.
        /// </param>
        /// <returns>
        ///		The integer value.
        /// </returns>
		public static int StringToInt32 (string text, int defaultValue)
		{
            if (text == null) {
                return defaultValue;
            }
            try {
                // The invariant culture keeps stored values portable. Leading or trailing spaces
                // and a sign are accepted, so " -5 " gives -5. Empty text or an overflow such as
                // "3000000000" throws, and the catch turns that into the default.
                return Int32.Parse(text, CultureInfo.InvariantCulture);
            }
            catch {
                return defaultValue;
            }
        }

        /// <summary>
        ///		Converts a string to a double.
        /// </summary>
        /// <param name="text">
        ///		The string to convert.
        /// </param>
        /// <param name="defaultValue">
        ///		Default value to return if <paramref name="text"/> is null or invalid.
        /// </param>
        /// <returns>
        ///		The double value.
        /// </returns>
		public static double StringToDouble (string text, double defaultValue)
		{
            if (text == null) {
                return defaultValue;
            }
            try {
                // NumberStyles.Number accepts thousands separators and a decimal point, so
                // "1,234.5" gives 1234.5. It rejects exponents, so "1e3" gives the default.
                return Double.Parse(text, NumberStyles.Number, CultureInfo.InvariantCulture);
            }
            catch {
                return defaultValue;
            }
        }

        /// <summary>
        ///		Converts a comma-separated string to a point.
        /// </summary>
        /// <param name="point">
        ///		The string to convert.
        /// </param>
        /// <param name="defaultPoint">
        ///		Default point to return if <paramref name="point"/> is null, empty or invalid.
        /// </param>
        /// <returns>
        ///		The point.
        /// </returns>
		public static Point StringToPoint (string point, Point defaultPoint)
		{
            // Sanity-check and split string.
            if (point == null || point.Length == 0) {
                return defaultPoint;
            }
            // Splitting into at most two pieces keeps any further commas in the second piece.
            // "3,4,5" gives "4,5" as y, which fails to parse and so returns the default.
            string [] cs = point.Split(new char[] { ',' }, 2);
            if (cs.Length < 2) {
                return defaultPoint;
            }
            // Parse string.
            try {
                // Spaces around each number are accepted, so "10, 20" gives Point(10, 20).
                int x = Int32.Parse(cs[0], CultureInfo.InvariantCulture);
                int y = Int32.Parse(cs[1], CultureInfo.InvariantCulture);
                return new Point(x, y);
            }
            catch {
                return defaultPoint;
            }
        }

        /// <summary>
        ///		Converts a comma-separated string to a rectangle.
        /// </summary>
        /// <param name="rect">
        ///		The string to convert.
        /// </param>
        /// <returns>
        ///		The rectangle.  If the string is null, empty or invalid then Rectangle (-1, -1, 0, 0) is
        ///		returned.
        /// </returns>
		public static Rectangle StringToRect (string rect)
		{
            // Create default rectangle.
            Rectangle defaultRect = new Rectangle(-1, -1, 0, 0);
            // Sanity-check and split string.
            if (rect == null || rect.Length == 0) {
                return defaultRect;
            }
            // At most four pieces: any fifth value stays attached to the height text, so the parse
            // fails and the default is returned.
            string [] cs = rect.Split(new char[] { ',' }, 4);
            if (cs.Length < 4) {
                return defaultRect;
            }
            // Parse string.
            try {
                int x = Int32.Parse(cs[0], CultureInfo.InvariantCulture);
                int y = Int32.Parse(cs[1], CultureInfo.InvariantCulture);
                // Width and height are parsed as unsigned, so a negative size such as "0,0,-5,10"
                // is rejected and the default rectangle is returned.
                uint cx = UInt32.Parse(cs[2], CultureInfo.InvariantCulture);
                uint cy = UInt32.Parse(cs[3], CultureInfo.InvariantCulture);
                return new Rectangle(x, y, (int)cx, (int)cy);
            }
            catch {
                return defaultRect;
            }
        }

        /// <summary>
        ///		Create the folder specified by the file pathname <paramref name="pathname"/>.
        /// </summary>
        /// <param name="pathname">
        ///		A non-null, non-empty pathname.
        /// </param>
        /// <returns>
        ///		The folder's DirectoryInfo.  If the folder already exists, or the pathname
        ///		has no folder part, null is returned.
        /// </returns>
		/// <exception cref="ArgumentOutOfRangeException">
		///		The pathname <paramref name="pathname"/> is empty.
		/// </exception>
		/// <exception cref="ArgumentNullException">
		///		The string <paramref name="pathname"/> is null.
		/// </exception>
        public static DirectoryInfo CreateFolderForFile (string pathname)
        {
            if (pathname == null) {
                throw new ArgumentNullException("pathname");
            }
            if (pathname.Length == 0) {
                throw new ArgumentOutOfRangeException("pathname");
            }
            // Only the folder part is created. For "report.txt" the folder part is empty and for a
            // root such as "C:\" it is null; both give null.
            String folderPathname = Path.GetDirectoryName(pathname);
            if (folderPathname == null || folderPathname.Length == 0) {
                return null;
            }
            // A null return does not mean failure: it also covers a folder that already exists.
            // Failure is reported only by exception.
            if (Directory.Exists(folderPathname)) {
                return null;
            }
            DirectoryInfo directoryInfo = Directory.CreateDirectory(folderPathname);
            if (directoryInfo == null || directoryInfo.Exists == false) {
                throw new DBModuleItfException("Failed to create folder " + folderPathname);
            }
            return directoryInfo;
        }
                
        /// <summary>
        /// Resolve the specified file or folder pathname which may contain
        /// one or more special tokens.
        /// </summary>
        /// <param name="pathname">
        /// A file or folder pathname, which may be relative, and may contain
        /// special tokens.
        /// </param>
        /// <exception cref="ArgumentNullException">
        /// <paramref name="pathname" /> is null.
        /// </exception>
        /// <exception cref="ArgumentOutOfRangeException">
        /// <paramref name="pathname" /> is empty.
        /// </exception>
        /// <exception cref="ArgumentException">
        /// <paramref name="pathname" /> contains only whitespace or invalid
        /// characters.
        /// </exception>
        /// <returns>
        /// The processed pathname.
        /// </returns>
        public static string ResolveSpecialPathname (string pathname)
        {
            if (pathname == null) {
                throw new ArgumentNullException("pathname");
            }
            if (pathname.Length == 0) {
                throw new ArgumentOutOfRangeException("pathname");
            }
            // Invalid characters are checked before whitespace, so a string that has both raises
            // the invalid-characters error.
            if (pathname.IndexOfAny(Path.GetInvalidPathChars()) >= 0) {
                throw new ArgumentException("The pathname contains invalid characters.", "pathname");
            }
            if (pathname.Trim().Length == 0) {
                throw new ArgumentException("The pathname contains only whitespace.", "pathname");
            }

            // Retrieve special paths.
            string myDocuments = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            string desktop = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory);

            // Special pathnames are case-insensitive.
            string lowerPathname = pathname.ToLowerInvariant();

            // Process special pathnames.
            if (lowerPathname == "%my documents%") {
                return myDocuments;
            }
            // The token must be the whole prefix and be followed by a backslash. A forward slash,
            // as in "%desktop%/x", is not matched and the pathname is returned unchanged.
            if (lowerPathname.StartsWith("%my documents%\\", StringComparison.OrdinalIgnoreCase)) {
                // 15 is the length of "%my documents%\", so "%My Documents%\a\b.txt" becomes the
                // Documents folder combined with "a\b.txt". The original text is cut, so the case
                // of the remainder is kept.
                return Path.Combine(myDocuments, pathname.Substring(15));
            }
            if (lowerPathname == "%desktop%") {
                return desktop;
            }
            if (lowerPathname.StartsWith("%desktop%\\", StringComparison.OrdinalIgnoreCase)) {
                // 10 is the length of "%desktop%\"; the same prefix rule applies.
                return Path.Combine(desktop, pathname.Substring(10));
            }
            
            // Text without a known token is returned untouched, neither made absolute nor
            // normalised.
            return pathname;
        }
       
	    /// <summary>
	    /// Resolve the specified file or folder pathname which may contain
	    /// one or more special tokens or may be relative.
	    /// </summary>
		/// <param name="pathname">
		/// A file or folder pathname which may contain special tokens, and
		/// which may be relative.
		/// </param>
		/// <param name="services">
		/// Module services.
		/// </param>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="pathname" /> is null.
		/// </exception>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="services" /> is null.
		/// </exception>
		/// <exception cref="ArgumentOutOfRangeException">
		/// <paramref name="pathname" /> is empty.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="pathname" /> contains only whitespace or invalid
		/// characters.
		/// </exception>
		/// <returns>
		/// The processed pathname.
		/// </returns>
	    public static string ResolveSpecialOrRelativePathname (string pathname, IModuleRuntimeServices services)
        {
            // The services argument is checked first, so a null services argument is reported even
            // when the pathname is also invalid.
            if (services == null) {
                throw new ArgumentNullException("services");
            }
            // Resolve pathname, which might contain special tokens.
            pathname = ResolveSpecialPathname(pathname);

            // If the pathname is rooted, then it's absolute or a UNC pathname,
            // but it's definitely a fully-qualified pathname.
            if (Path.IsPathRooted(pathname)) {
                // A rooted pathname, whether it has a drive, is a UNC path or starts with a single
                // backslash, is returned without normalising, so any ".." in it is kept.
                return pathname;
            }

            // Create a fully-qualified pathname by prepending it with the default work folder.
            pathname = Path.Combine(services.WorkFolderPathname, pathname);
            // GetFullPath collapses "." and "..". With work folder "C:\Work", the pathname
            // "..\out" gives "C:\out".
            pathname = Path.GetFullPath(pathname);
            return pathname;
        }

        /// <summary>
        ///		Resolve the specified file or folder pathname which may contain
        ///		one or more special tokens or may be relative.
        /// </summary>
        /// <param name="pathname">
        ///		A file or folder pathname which may contain special tokens, and
        ///		which may be relative.
        /// </param>
        /// <param name="relativeFolderPathname">
        ///		If <paramref name="pathname" /> is a relative pathname, it is resolved
        ///		against this folder, which may also contain special tokens.
        /// </param>
		/// <exception cref="ArgumentNullException">
		///		<paramref name="pathname" /> or <paramref name="relativeFolderPathname" /> is null.
		/// </exception>
		/// <exception cref="ArgumentOutOfRangeException">
		///		<paramref name="pathname" /> or <paramref name="relativeFolderPathname" /> is empty.
		/// </exception>
		/// <exception cref="ArgumentException">
		///		<paramref name="pathname" /> or <paramref name="relativeFolderPathname" />
		///		contains only whitespace or invalid characters.
		/// </exception>
		/// <returns>
		///		The processed pathname.
		/// </returns>
        public static string ResolveSpecialOrRelativePathname (
            string pathname,
            string relativeFolderPathname)
        {
            // The folder is validated even when the pathname turns out to be rooted and the folder
            // is never used.
            if (relativeFolderPathname == null) {
                throw new ArgumentNullException("relativeFolderPathname");
            }
            if (relativeFolderPathname.Length == 0) {
                throw new ArgumentOutOfRangeException("relativeFolderPathname");
            }
            if (relativeFolderPathname.IndexOfAny(Path.GetInvalidPathChars()) >= 0) {
                throw new ArgumentException(
                    "The relative folder pathname contains invalid characters.",
                    "relativeFolderPathname");
            }
            if (relativeFolderPathname.Trim().Length == 0) {
                throw new ArgumentException(
                    "The relative folder pathname contains only whitespace.",
                    "relativeFolderPathname");
            }
            // Resolve the pathname, which may contain special tokens.
            pathname = ResolveSpecialPathname(pathname);
            
            // If the pathname is rooted, then it's absolute or a UNC pathname,
            // but it's definitely a fully-qualified pathname.
            if (Path.IsPathRooted(pathname)) {
                return pathname;
            }
            
            // Create a fully-qualified pathname by prepending it with the
            // passed-in work folder, which may also contain special tokens.
            relativeFolderPathname = ResolveSpecialPathname(
                relativeFolderPathname);
            // The folder has its tokens resolved too, so "%desktop%" works as the base. A base
            // that is still relative is then resolved by GetFullPath against the current
            // directory.
            pathname = Path.Combine(relativeFolderPathname, pathname);
            pathname = Path.GetFullPath(pathname);
            return pathname;
        }

        /// <summary>
        ///		Retrieves a well-formatted string representing an XML node.
        /// </summary>
        /// <param name="node">
        ///		Node to convert to a string.
        /// </param>
        /// <returns>
        ///		A well-formatted string representing the XML node.
        /// </returns>
        /// <remarks>
        ///		The node is written to a StringWriter which has an encoding of utf-16,
        ///		so any XML declaration that is written names utf-16 as its encoding.
        /// </remarks>
		/// <exception cref="ArgumentNullException">
		///		<paramref name="node" /> is null.
		/// </exception>
        public static string GetXmlNodeAsFormattedString (XmlNode node)
        {
            if (node == null) {
                throw new ArgumentNullException("node");
            }
            // Write the node to a new string writer to which has default encoding of UTF-16.
            StringWriter stringWriter = new StringWriter(CultureInfo.InvariantCulture);
            // Indented output is meant for display and storage; whitespace inside mixed content
            // may change.
            XmlTextWriter writer = new XmlTextWriter(stringWriter);
            writer.Formatting = Formatting.Indented;
            node.WriteTo(writer);
            string buffer = stringWriter.ToString();
            writer.Close();
            stringWriter.Close();
            return buffer;
        }

        /// <summary>
        ///		Converts the content of a string containing a base-64 encoded binary stream
        ///		to a bitmap.
        /// </summary>
        /// <param name="base64Text">
        ///		The string containing a base-64 encoded binary stream, for example an
        ///		icon loaded from an XML step configuration.
        /// </param>
        /// <returns>
        ///		The bitmap, or null if a conversion error occurs.
        /// </returns>
		/// <exception cref="ArgumentNullException">
		///		<paramref name="base64Text" /> is null.
		/// </exception>
        public static Bitmap LoadBitmapFromBase64XmlByteStream (
            string base64Text)
        {
            if (base64Text == null) {
                throw new ArgumentNullException("base64Text");
            }
            // Create an XML wrapper around the passed-in string.
            string buffer = String.Format(
                CultureInfo.InvariantCulture,
                "<?xml version=\"1.0\" encoding=\"utf-16\"?><base64Binary>{0}</base64Binary>",
                base64Text);
            XmlTextReader xmlTextReader = null;
            try {
                // Deserialize a byte array.
                xmlTextReader = new XmlTextReader(new StringReader(buffer));

                System.Xml.Serialization.XmlSerializer xmlSerializer =
                    new System.Xml.Serialization.XmlSerializer(typeof(byte[]));
                // The memory stream is left open because a Bitmap needs its source stream for its
                // whole lifetime.
                return new Bitmap(new MemoryStream(
                    (byte[])xmlSerializer.Deserialize(xmlTextReader)));
            }
            catch {
                // Any failure, including bad base-64, image data that is not a bitmap, or text
                // containing "<" that breaks the wrapper, gives null rather than an exception.
                return null;
            }
            finally {
                // Ensure that the XML text reader is closed.
                if (xmlTextReader != null) {
                    xmlTextReader.Close();
                }
            }
        }

        /// <summary>
        ///		Convert lfs to crlfs.
        /// </summary>
        /// <returns>
        ///		If the first lf in the input text is not preceded by a cr, the input text
        ///		with all lfs replaced with crlfs.  If the newline string of this environment
        ///		is "\n", the input text is returned unchanged.
        /// </returns>
		/// <exception cref="ArgumentNullException">
		///		<paramref name="text" /> is null.
		/// </exception>
        public static string ConvertNewLinesFromUnixToEnvironment (string text)
		{
            if (text == null) {
                throw new ArgumentNullException("text");
            }
            if (text.Length == 0) {
                return text;
            }
            // On a platform whose newline is already "\n", nothing needs converting.
            if (string.Equals(Environment.NewLine, "\n", StringComparison.Ordinal)) {
                return text;
            }
            int position = text.IndexOf('\n');
            if (position < 0) {
                return text;
            }
            // Only the first line feed is examined. "a\nb" becomes "a\r\nb", while "a\r\nb\nc" is
            // returned unchanged. Testing position 0 first avoids reading before the start of the
            // string.
            if (position == 0 || text[position - 1] != '\r') {
                return text.Replace("\n", "\r\n");
            } 
            else {
                return text;
            }
        }

        // SECTION 2. Private constructors and destructors.

		/// <summary>
		///		Private constructor for class Helper (prevents instantiation).
		/// </summary>
		private Helper ()
		{
		}
	}
}
