/*
 * Exercises CXML from end to end. A document is built in memory from a root name and filled
 * through path writes. It is then saved and reopened twice, once from the file and once from its
 * text. The copy loaded from the file is edited through a path built with CXPath and written back
 * with the parameterless Save.
 */
using System;
using Alneren.XML;

// Writes values by path into a new document, saves it to the file given, reads it back and
// prints each result.
class Program
{
	static void Main(string[] args)
	{
		// Without an argument the document is written to example.xml, relative to the working
		// directory.
		string file = args.Length > 0 ? args[0] : "example.xml";

		CXML xml = new CXML("root");
		Console.WriteLine("WriteBoolean: " + xml.WriteBoolean("/root/settings/sound", true));
		Console.WriteLine("WriteInteger: " + xml.WriteInteger("/root/settings/volume", 7));
		Console.WriteLine("WriteLong: " + xml.WriteLong("/root/settings/ticks", 9876543210L));
		Console.WriteLine("WriteString: " + xml.WriteString("/root/players/player[1]/name", "Alice"));
		// player[2] does not exist yet, so CreatePath adds a second player element for it.
		Console.WriteLine("WriteString: " + xml.WriteString("/root/players/player[2]/name", "Bob"));
		Console.WriteLine("WriteByteArray: " + xml.WriteByteArray("/root/players/player[2]/data", new byte[] { 1, 2, 3 }));
		Console.WriteLine("CreatePath: " + xml.CreatePath("/root/players/player[3]").Name);
		xml.Save(file);
		Console.WriteLine("Saved to " + file);

		CXML fromFile = new CXML(CXML.ESource.FilePath, file);
		Console.WriteLine("ReadBoolean: " + fromFile.ReadBoolean("/root/settings/sound"));
		Console.WriteLine("ReadInteger: " + fromFile.ReadInteger("/root/settings/volume"));
		Console.WriteLine("ReadLong: " + fromFile.ReadLong("/root/settings/ticks"));
		Console.WriteLine("ReadString: " + fromFile.ReadString("/root/players/player[2]/name"));
		Console.WriteLine("ReadByteArray: " + string.Join(",", fromFile.ReadByteArray("/root/players/player[2]/data")));
		// /root/missing is never written, so the read gives its fallback: an empty string when no
		// default is passed, and 42 when one is.
		Console.WriteLine("Missing value: '" + fromFile.ReadString("/root/missing") + "', with default: " + fromFile.ReadInteger("/root/missing", 42));

		CXML fromString = new CXML(CXML.ESource.XMLString, System.IO.File.ReadAllText(file));
		Console.WriteLine("From string, ReadInteger: " + fromString.ReadInteger("/root/settings/volume"));

		Console.WriteLine("ElementCount of player: " + fromFile.ElementCount("/root/players/player"));
		CXPath path = new CXPath("root");
		path.AddLevel("players");
		path.AddLevel("player", 1);
		// RemoveLevel drops the last level, player[1], so path is /root/players/ again, and path +
		// "player[1]" then addresses the first player.
		path.RemoveLevel();
		fromFile.ClearChildrenOf(path + "player[1]");
		Console.WriteLine("After ClearChildrenOf " + (path + "player[1]").ToString + ", name: '" + fromFile.ReadString("/root/players/player[1]/name") + "'");
		fromFile.Save();
		// Clearing player[1] removed Alice's name, and player[3] never had one, so the fresh load
		// finds only Bob's name and counts 1.
		Console.WriteLine("Save() wrote back to " + file + ": " + new CXML(CXML.ESource.FilePath, file).ElementCount("/root/players/player/name") + " names left");
	}
}
