using System;
using System.Xml;

namespace Alneren.XML
{
	/// <summary>
	/// Provides an XML Helper class.  This class simplifies reading and writing values to an XML document.
	/// </summary>
	public class CXML
    {
		#region Member

		XmlDocument myDocument;
		private string mySavePath;

		#endregion

		#region Creation

		/// <summary>
		/// Initializes a new instance of the <see cref="CXML"/> class.
		/// </summary>
		/// <param name="RootNodeName">Name of the root node.</param>
		public CXML(string RootNodeName)
		{
			myDocument = new XmlDocument();

			// The declaration goes before the root element so the saved file starts with an XML
			// header.
			XmlDeclaration declaration = myDocument.CreateXmlDeclaration("1.0", "utf-8", null);
			XmlElement node = myDocument.CreateElement(RootNodeName);

			myDocument.InsertBefore(declaration, myDocument.DocumentElement);
			myDocument.AppendChild(node);
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="CXML"/> class.
		/// </summary>
		/// <param name="Source">The source.</param>
		/// <param name="XML">The XML.</param>
		public CXML(ESource Source, string XML)
		{
			myDocument = new XmlDocument();
			// With no resolver, external DTDs and entities named in the loaded XML are not
			// fetched.
			myDocument.XmlResolver = null;

			if (Source == ESource.XMLString)
			{
				myDocument.LoadXml(XML);
			}
			else
			{
				myDocument.Load(XML);
				// Only a document loaded from a file remembers its path, so Save() without
				// arguments can write it back.
				mySavePath = XML;
			}
		}

		#endregion

		#region Load/Save

		/// <summary>
		/// Saves this instance.
		/// </summary>
		public void Save(string Path)
		{
			myDocument.Save(Path);
			// The path is remembered only after a successful save, so later Save() calls use it.
			mySavePath = Path;
		}

		/// <summary>
		/// Saves this instance.
		/// </summary>
		public void Save()
		{
			// A document built from a root name or a string has no save path until Save(Path) has
			// been called once.
			if (mySavePath == null) { throw new Exception("This document was not opened from from a file or saved.  You cannot use Save()."); }
			Save(mySavePath);
		}
		#endregion

		#region Writing

		/// <summary>
		/// Writes the specified parent node.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <param name="Value">if set to <c>true</c> [value].</param>
		/// <returns>True if the write succeeded.</returns>
		public bool WriteBoolean(string Path, bool Value)
		{
			// CreatePath builds any missing elements, so a write to a new path adds nodes to the
			// document.
			XmlNode n = CreatePath(Path);
			if (n == null) { return false; }
			n.InnerText = Value.ToString();
			return true;
		}

		/// <summary>
		/// Writes the specified parent node.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <param name="Value">The value.</param>
		/// <returns>True if the write succeeded</returns>
		public bool WriteInteger(string Path, int Value)
		{
			XmlNode n = CreatePath(Path);
			if (n == null) { return false; }
			n.InnerText = Value.ToString();
			return true;
		}

		/// <summary>
		/// Writes the specified parent node.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <param name="Value">The value.</param>
		/// <returns>True if the write succeeded</returns>
		public bool WriteLong(string Path, long Value)
		{
			XmlNode n = CreatePath(Path);
			if (n == null) { return false; }
			n.InnerText = Value.ToString();
			return true;
		}

		/// <summary>
		/// Writes the specified parent node.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <param name="Value">The value.</param>
		/// <returns>True if the write succeeded</returns>
		public bool WriteString(string Path, string Value)
		{
			XmlNode n = CreatePath(Path);
			if (n == null) { return false; }
			// A null Value throws here, because ToString is called on it.
			n.InnerText = Value.ToString();
			return true;
		}

		/// <summary>
		/// Writes a BASE64 encoded byte array to the specified XPath.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <param name="Value">The value.</param>
		/// <returns>True if the write succeeded</returns>
		public bool WriteByteArray(string Path, byte[] Value)
		{
			// Null Value makes Convert.ToBase64String throw; an empty array is stored as empty
			// text.
			return WriteString(Path, Convert.ToBase64String(Value));
		}

		#endregion

		#region Reading

		/// <summary>
		/// Reads the boolean.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <param name="DefaultValue">The default value.</param>
		/// <returns></returns>
		public bool ReadBoolean(string Path, bool DefaultValue)
		{
			XmlNode n = myDocument.SelectSingleNode(Path);
			if (n == null) { return DefaultValue; }
			// A missing node returns the default, but text that is not "True" or "False" throws
			// instead of falling back.
			return Convert.ToBoolean(n.InnerText);
		}

		/// <summary>
		/// Reads the bool value and returns it.  Returns false if the node could not be found.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <returns></returns>
		public bool ReadBoolean(string Path)
		{
			XmlNode n = myDocument.SelectSingleNode(Path);
			if (n == null) { return false; }
			return Convert.ToBoolean(n.InnerText);
		}

		/// <summary>
		/// Reads the integer.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <param name="DefaultValue">The default value.</param>
		/// <returns>If the value could not be read, the default value then becomes value.</returns>
		public int ReadInteger(string Path, int DefaultValue)
		{
			XmlNode n = myDocument.SelectSingleNode(Path);
			if (n == null) { return DefaultValue; }
			// Text that is not a whole number, or is out of int range, throws instead of returning
			// the default.
			return Convert.ToInt32(n.InnerText);
		}

		/// <summary>
		/// Reads the integer.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <returns>0 will be returned on an error.</returns>
		public int ReadInteger(string Path)
		{
			XmlNode n = myDocument.SelectSingleNode(Path);
			if (n == null) { return 0; }
			return Convert.ToInt32(n.InnerText);
		}

		/// <summary>
		/// Reads the long.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <param name="DefaultValue">The default value.</param>
		/// <returns>If the value could not be read, the default value then becomes value.</returns>
		public long ReadLong(string Path, long DefaultValue)
		{
			XmlNode n = myDocument.SelectSingleNode(Path);
			if (n == null) { return DefaultValue; }
			return Convert.ToInt64(n.InnerText);
		}

		/// <summary>
		/// Reads the long.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <returns>0 will be returned on an error.</returns>
		public long ReadLong(string Path)
		{
			XmlNode n = myDocument.SelectSingleNode(Path);
			if (n == null) { return 0; }
			return Convert.ToInt64(n.InnerText);
		}

		/// <summary>
		/// Reads the string.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <param name="DefaultValue">The default value.</param>
		/// <returns>If the value could not be read, the default value then becomes value.</returns>
		public string ReadString(string Path, string DefaultValue)
		{
			XmlNode n = myDocument.SelectSingleNode(Path);
			if (n == null) { return DefaultValue; }
			return n.InnerText;
		}

		/// <summary>
		/// Reads the string.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <returns>"" (empty string) if the value could not be read.</returns>
		public string ReadString(string Path)
		{
			XmlNode n = myDocument.SelectSingleNode(Path);
			if (n == null) { return ""; }
			return n.InnerText;
		}

		/// <summary>
		/// Reads the byte array.
		/// </summary>
		/// <param name="Path">The path.</param>
		/// <returns></returns>
		public byte[] ReadByteArray(string Path)
		{
			string s = ReadString(Path);
			// ReadString returns "" rather than null for a missing node, so a missing node gives
			// an empty array.
			if (s == null) { return null; }
			return Convert.FromBase64String(s);
		}
		
		#endregion

		#region CreatePath

		/// <summary>
		/// Creates the path (makes every node along the path if they don't exist).
		/// </summary>
		/// <param name="XPath">The path.</param>
		/// <returns>The child node specified by the path.</returns>
		public XmlNode CreatePath(string XPath)
		{
			// The path is broken into levels; each level with an index is looked up with that
			// index, such as "item[2]".
			CXPath path = new CXPath(XPath);

			XmlNode parent = myDocument;

			// Levels run from the root downward, so each one is searched under the node found or
			// created just before it.
			for (int i = 1; i <= path.LevelCount; i++)
			{
				CXPath.CLevel lvl = path.Level(i);
				// Each level is searched relative to its parent, so a name matched elsewhere in
				// the document is not reused.
				XmlNode n = parent.SelectSingleNode(lvl.XPath);
				if (n == null)
				{
					// Elements of the name are added until the index exists, so asking for "item[3]"
					// when none exists creates three items and goes on from the third.
					int count = parent.SelectNodes(lvl.Name).Count;
					do
					{
						n = myDocument.CreateElement(lvl.Name);
						parent.AppendChild(n);
					} while (++count < lvl.Index);
				}
					
				parent = n;
			}

			return parent;
		}
		#endregion

		#region Misc Functions

		/// <summary>
		/// Returns how many XML elements exist with a given xpath.
		/// </summary>
		/// <param name="OnSameXPath">The XPath applied to each element.</param>
		/// <returns></returns>
		public int ElementCount(string OnSameXPath)
		{
			XmlNodeList l = null;
			try
			{
				// An XPath that is not valid throws here, and it is counted as zero matches rather
				// than passed on.
				l = myDocument.SelectNodes(OnSameXPath);
			}
			catch
			{
				return 0;
			}
			if (l == null) { return 0; }
			return l.Count;
		}

		/// <summary>
		/// Clears all children nodes of the specified path.
		/// </summary>
		/// <param name="path">The path.</param>
		public void ClearChildrenOf(CXPath path)
		{
			// The trailing slash is removed first, because XPath rejects a path that ends in "/".
			XmlNode n = myDocument.SelectSingleNode(path.ToStringWithoutLastSlash);
			if (n == null) { return; }
			// RemoveAll also drops the node's attributes, not only its child nodes.
			n.RemoveAll();
		}

		#endregion

		#region ESource

		/// <summary>
		/// Specifies a data source.
		/// </summary>
		public enum ESource : byte
		{
			/// <summary>
			/// Specifies that the given XML is a file path.
			/// </summary>
			FilePath,
			/// <summary>
			/// Specifies that the given XML is XML.
			/// </summary>
			XMLString
		}
		#endregion
	}
}
