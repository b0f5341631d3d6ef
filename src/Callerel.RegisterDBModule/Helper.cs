using System;
using System.Globalization;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.Xml;
using System.Xml.Serialization;

namespace Callerel.RegisterDBModule
{
	/// <summary>
	/// RegisterDBModule's helper class.
	/// </summary>
	internal class Helper
	{
		#region Construction and Destruction

		/// <summary>
		/// Private constructor to prevent instantiation.
		/// </summary>
		private Helper()
		{
		}

		#endregion

		#region Methods

		/// <summary>
		/// Converts a string into a bool value, using the same formats 
		/// as bool.Parse().  However, this method is "tolerant", and
		/// doesn't throw an exception if the string is invalid.  Instead,
		/// the method returns false.
		/// </summary>
		/// <param name="s">String to convert.</param>
		/// <returns>Converted value.</returns>
		public static bool StringToBool( string s )
		{
			if (s == null)
			{
				throw new ArgumentNullException("s");
			}

			// Trimming and lower-casing with the invariant culture make inputs such as " TRUE " or
			// "True" match, and the result does not depend on the machine's locale.
			s = s.Trim();
			s = s.ToLower(CultureInfo.InvariantCulture);

			switch (s)
			{
				case "1":
				case "true": return true;
				case "0":
				case "false": return false;
				// Any unrecognised text, including an empty or whitespace-only string, gives
				// false. Only a null argument throws.
				default: return false;
			}
		}


		/// <summary>
		/// Converts a Bitmap object into a text string.
		/// </summary>
		/// <param name="bitmap">The Bitmap object to convert.</param>
		/// <returns>String containing a representation of the Bitmap object, or
		/// null if the conversion failed.</returns>
		public static string ConvertBitmapToString(Bitmap bitmap)
		{
			if (bitmap == null)
			{
				throw new ArgumentNullException("bitmap");
			}
			
			try
			{
				MemoryStream stream = new MemoryStream();
				bitmap.Save(stream, ImageFormat.Gif);

				System.Text.StringBuilder builder = new System.Text.StringBuilder();
				StringWriter writer = new StringWriter(builder, CultureInfo.InvariantCulture);
				XmlTextWriter xmlWriter = new XmlTextWriter(writer);
				// ToArray returns only the bytes written, without the stream's unused capacity.
				// XmlSerializer writes a byte[] as base64 text inside a single root element.
				byte[] bytes = stream.ToArray();
				XmlSerializer serializer = new XmlSerializer(bytes.GetType());

				serializer.Serialize(xmlWriter, bytes);
				xmlWriter.Close();

				string s = builder.ToString();
				XmlDocument doc = new XmlDocument();
				doc.LoadXml(s);

				// The root element's inner text is the base64 body alone, so the XML wrapper is
				// dropped and only the encoded GIF bytes are returned.
				return doc.DocumentElement.InnerText;
			}
			catch
			{
				// Any failure while saving or serializing gives null instead of an exception. Only
				// a null bitmap throws.
				return null;
			}
		}


		/// <summary>
		/// Ensures that the folder for a file path exists, creating the
		/// folder if not.
		/// </summary>
		/// <param name="pathname">Pathname of the file whose folder is
		/// required.</param>
		/// <returns>A DirectoryInfo object representing the created
		/// folder, or null if the folder already exists.</returns>
		public static DirectoryInfo CreateFolderForFile(string pathname)
		{
			if (pathname == null)
			{
				throw new ArgumentNullException("pathname");
			}
			if (pathname.Length == 0)
			{
				throw new ArgumentOutOfRangeException("pathname");
			}

			string folder = Path.GetDirectoryName(pathname);
			// A bare file name such as "list.xml" has no folder part. Nothing is created, and null
			// is returned just as when the folder already exists, so callers cannot tell these two
			// cases apart.
			if ((folder == null) || (folder.Length == 0))
			{
				// No drive/folder in pathname; presumably drive/folder is "this" one
				return null;
			}

			if (Directory.Exists(folder))
			{
				// Folder already exists
				return null;
			}

			DirectoryInfo info = Directory.CreateDirectory(folder);
			// This makes sure the folder exists before returning, so a caller never receives a
			// DirectoryInfo for a folder that isn't there.
			if ((info == null) || (info.Exists == false))
			{
				throw new RegisterDBModuleException("Failed to create folder " + folder);
			}

			return info;
		}


		/// <summary>
		/// Formats an XML node.
		/// </summary>
		/// <param name="node">The XML node.</param>
		/// <returns>String representing XML node.</returns>
		public static string GetXmlNodeAsFormattedString(XmlNode node)
		{
			if (node == null)
			{
				throw new ArgumentNullException("node");
			}

			// A null format provider means the writer uses the current culture. Main sets that
			// culture to invariant for the whole run.
			StringWriter tw = new StringWriter((IFormatProvider) null);
			XmlTextWriter xmlWriter = new XmlTextWriter(tw);
			xmlWriter.Formatting = Formatting.Indented;

			node.WriteTo(xmlWriter);

			string s = tw.ToString();

			xmlWriter.Close();
			tw.Close();

			return s;
		}

		#endregion

	}
}
