using System;

namespace Alneren.XML
{
	/// <summary>
	/// Represents an XPath made up of levels, each with an optional index.
	/// </summary>
	public class CXPath
	{
		#region Member

		/// <summary>
		/// Empty means no levels; once any text is set the setter keeps it wrapped in slashes, for
		/// example "a/b" becomes "/a/b/".
		/// </summary>
		private string myPath = "";

		#endregion

		#region Creation

		/// <summary>
		/// Initializes a new instance of the <see cref="CXPath"/> class.
		/// </summary>
		public CXPath()
		{}

		/// <summary>
		/// Initializes a new instance of the <see cref="CXPath"/> class.
		/// </summary>
		/// <param name="Path">The path.</param>
		public CXPath(string Path)
		{
			PrivatePath = Path;
		}

		#endregion

		#region Properties

		private string PrivatePath
		{
			set
			{
				myPath = value;
				// An empty path is left empty, because indexing the first or last character would
				// throw.
				if (myPath.Length == 0) { return; }

				if (myPath[myPath.Length - 1] != '/') { myPath += '/'; }
				if (myPath[0] != '/') { myPath = '/' + myPath; }
			}
			get { return myPath; }
		}

		#endregion

		#region Helpers

		/// <summary>
		/// Adds the level.
		/// </summary>
		/// <param name="Level">The level.</param>
		public void AddLevel(string Level)
		{
			AddLevel(new CLevel(Level));
		}

		/// <summary>
		/// Adds the level.
		/// </summary>
		/// <param name="Level">The level.</param>
		/// <param name="Index">The index.</param>
		public void AddLevel(string Level, int Index)
		{
			AddLevel(new CLevel(Level, Index));
		}

		/// <summary>
		/// Adds the level.
		/// </summary>
		/// <param name="Level">The level.</param>
		public void AddLevel(CLevel Level)
		{
			PrivatePath += Level.XPath;
		}

		/// <summary>
		/// Removes the level.
		/// </summary>
		public void RemoveLevel()
		{
			// The search starts before the trailing slash, so for "/a/b/" it finds the slash at 2
			// and leaves "/a/".
			int loc = myPath.LastIndexOf("/", myPath.Length - 2);
			// When no earlier slash exists the path is left unchanged; a path holding only "/"
			// makes the start index negative, which throws.
			if (loc < 0) { return; }

			// Passing back through the setter restores the trailing slash that Substring dropped.
			PrivatePath = myPath.Substring(0, loc);
		}

		#endregion

		#region Conversion

		/// <summary>
		/// Returns a <see cref="T:System.String"/> that represents the current <see cref="T:System.Object"/>.
		/// </summary>
		/// <value></value>
		/// <returns>
		/// A <see cref="T:System.String"/> that represents the current <see cref="T:System.Object"/>.
		/// </returns>
		public string ToString
		{
			get { return PrivatePath; }
		}

		/// <summary>
		/// Gets to string without the last slash.
		/// </summary>
		/// <value>To string without last slash.</value>
		public string ToStringWithoutLastSlash
		{
			get
			{
				// An empty path throws here, because Substring is asked for position -1.
				if (myPath.Substring(myPath.Length - 1, 1) == "/")
				{
					return myPath.TrimEnd('/');
				}
				else
				{
					return myPath;
				}
			}
		}

		#endregion

		#region Individual Access

		/// <summary>
		/// Gets the level count.
		/// </summary>
		/// <value>The level count.</value>
		public int LevelCount
		{
			get
			{
				int count = 0;
				int loc = 0;

				// Counts every slash after position 0, which for a normalized path equals the
				// number of levels: "/a/b/" gives 2.
				while ((loc = PrivatePath.IndexOf("/", loc + 1)) >= 0)
				{
					count++;
				}

				return count;
			}
		}

		/// <summary>
		/// Levels the specified index.  Index is 1 based.  1 is the root. 
		/// </summary>
		/// <param name="index">The index.</param>
		public CLevel Level(int index)
		{
			// Walks slashes from the beginning until the index-th one past the leading slash; start
			// marks where that level's text begins.
			int slash = 0;

			int loc = 0;
			int start = 0;
			do
			{
				loc++;
				start = loc;
				loc = PrivatePath.IndexOf("/", loc);
				// When the index is beyond the last slash, the rest of the path after start becomes
				// the level.
				if (loc < 0) { break; }
				slash++;
			} while (slash != index);

			if (loc<0)
			{
				return new CLevel(PrivatePath.Substring(start, PrivatePath.Length - start));
			}
			else
			{
				return new CLevel(PrivatePath.Substring(start, loc - start));
			}			
		}

		#endregion

		#region Operators

		/// <summary>
		/// Implements the operator +.
		/// </summary>
		/// <param name="left">The left.</param>
		/// <param name="right">The right.</param>
		/// <returns>The result of the operator.</returns>
		public static CXPath operator +(CXPath left, string right)
		{
			// Both operands are joined as text and then normalized by the constructor, so a slash
			// is not added between them.
			return new CXPath(left.ToString + right);
		}

		/// <summary>
		/// Implements the operator +.
		/// </summary>
		/// <param name="left">The left.</param>
		/// <param name="right">The right.</param>
		/// <returns>The result of the operator.</returns>
		public static CXPath operator +(string left, CXPath right)
		{
			return new CXPath(left + right.ToString);
		}

		#endregion

		#region CLevel

		/// <summary>
		/// Represents a level in an XPath.
		/// </summary>
		public class CLevel
		{
			#region Member

			private string myName;
			private int myIndex;

			#endregion

			#region Creation

			/// <summary>
			/// Initializes a new instance of the <see cref="CXPath.CLevel"/> class.
			/// </summary>
			/// <param name="Name">The name of the element.</param>
			/// <param name="Index">The index of the element.  If the index is -1 (or less then 1) the index won't be mentioned in the XPath.</param>
			public CLevel(string Name, int Index)
			{
				myName = Name;
				myIndex = Index;
			}

			/// <summary>
			/// Initializes a new instance of the <see cref="CXPath.CLevel"/> class.
			/// </summary>
			/// <param name="XPath">The XPath.</param>
			public CLevel(string XPath)
			{

				// A trailing "]" is read as an index such as "item[3]"; the digits are gathered
				// right to left up to the "[".
				if (XPath[XPath.Length - 1] == ']')
				{
					int i;
					string num = "";

					for (i = XPath.Length - 2; i >= 0; i--)
					{
						if (XPath[i] != '[')
						{
							num = XPath[i] + num;
						}
						else
						{
							myName = XPath.Substring(0, i);
							// Text between the brackets that is not a whole number makes
							// Convert.ToInt32 throw.
							myIndex = Convert.ToInt32(num);
							return;
						}
					}
				}
				else
				{
					myName = XPath;
					myIndex = -1;
				}
			}

			#endregion

			#region Properties

			/// <summary>
			/// Gets the name.
			/// </summary>
			/// <value>The name.</value>
			public string Name
			{
				get { return myName; }
			}

			/// <summary>
			/// Gets the index.
			/// </summary>
			/// <value>The index.</value>
			public int Index
			{
				get { return myIndex; }
			}

			/// <summary>
			/// Gets the XPath.
			/// </summary>
			/// <value>The XPath.</value>
			public string XPath
			{
				get
				{
					// Index 0 or below leaves the name bare, so the first matching element is
					// selected.
					if (myIndex > 0)
					{
						return myName + "[" + myIndex + "]";
					}
					else
					{
						return myName;
					}
				}
			}

			#endregion
		}
		#endregion
	}

}
