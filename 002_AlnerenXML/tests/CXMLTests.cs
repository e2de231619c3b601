/*
 * xUnit tests for CXML. Most tests start from the same document, which Written builds. Tests that
 * need a file use a temporary one, and Dispose deletes it after each test. The tests check that
 * values read back the same from a file and from its text, what missing paths and bad XPath give,
 * and that writes past the last index pad with new elements. They also check that the
 * parameterless Save needs a file the document was loaded from.
 */
using System;
using System.IO;
using Alneren.XML;
using Xunit;

public class CXMLTests : IDisposable
{
	/// <summary>
	/// GetTempFileName creates an empty file, so each test instance gets a path of its own.
	/// </summary>
	readonly string file = Path.GetTempFileName();

	public void Dispose() { File.Delete(file); }

	static CXML Written()
	{
		CXML xml = new CXML("root");
		Assert.True(xml.WriteBoolean("/root/a/flag", true));
		Assert.True(xml.WriteInteger("/root/a/int", -7));
		Assert.True(xml.WriteLong("/root/a/long", 9876543210L));
		Assert.True(xml.WriteString("/root/item[1]/name", "first"));
		Assert.True(xml.WriteString("/root/item[2]/name", "second"));
		Assert.True(xml.WriteByteArray("/root/item[2]/data", new byte[] { 1, 2, 3 }));
		return xml;
	}

	[Fact]
	public void ValuesWrittenByPathReadBackFromFileAndString()
	{
		Written().Save(file);

		// Both load routes must yield identical values, so one loop runs every assert against
		// each.
		foreach (CXML xml in new[] { new CXML(CXML.ESource.FilePath, file), new CXML(CXML.ESource.XMLString, File.ReadAllText(file)) })
		{
			Assert.True(xml.ReadBoolean("/root/a/flag"));
			Assert.Equal(-7, xml.ReadInteger("/root/a/int"));
			Assert.Equal(9876543210L, xml.ReadLong("/root/a/long"));
			Assert.Equal("first", xml.ReadString("/root/item[1]/name"));
			Assert.Equal("second", xml.ReadString("/root/item[2]/name"));
			Assert.Equal(new byte[] { 1, 2, 3 }, xml.ReadByteArray("/root/item[2]/data"));
		}
	}

	[Fact]
	public void MissingValueGivesEmptyOrDefault()
	{
		CXML xml = Written();
		Assert.Equal("", xml.ReadString("/root/none"));
		Assert.Equal(0, xml.ReadInteger("/root/none"));
		Assert.Equal(5, xml.ReadInteger("/root/none", 5));
		Assert.True(xml.ReadBoolean("/root/none", true));
		Assert.Empty(xml.ReadByteArray("/root/none"));
	}

	[Fact]
	public void WriteToAMissingIndexAddsElementsUpToItOnce()
	{
		CXML xml = Written();
		// Two items exist, so writing item[5] also creates item[3] and item[4]. The repeated write
		// must find item[5] rather than add more, which leaves five items and one x.
		Assert.True(xml.WriteString("/root/item[5]/x", "fifth"));
		Assert.True(xml.WriteString("/root/item[5]/x", "fifth"));
		Assert.Equal(5, xml.ElementCount("/root/item"));
		Assert.Equal("fifth", xml.ReadString("/root/item[5]/x"));
		Assert.Equal(1, xml.ElementCount("/root/item/x"));
	}

	[Fact]
	public void ElementCountCountsRepeatsAndZeroForInvalidXPath()
	{
		CXML xml = Written();
		Assert.Equal(2, xml.ElementCount("/root/item"));
		// "/root/[[" is not a valid XPath, and the count is 0 instead of an exception.
		Assert.Equal(0, xml.ElementCount("/root/[["));
	}

	[Fact]
	public void ClearChildrenOfEmptiesTheNodeAndSaveWritesBack()
	{
		Written().Save(file);
		CXML xml = new CXML(CXML.ESource.FilePath, file);
		CXPath path = new CXPath("root");
		path.AddLevel("a");
		path.RemoveLevel();
		xml.ClearChildrenOf(path + "item[2]");
		xml.Save();

		CXML again = new CXML(CXML.ESource.FilePath, file);
		Assert.Equal(0, again.ElementCount("/root/item[2]/*"));
		Assert.Equal("first", again.ReadString("/root/item[1]/name"));
	}

	[Fact]
	public void SaveWithoutARememberedPathThrows()
	{
		// A document made from a root name or from a string has no file for Save() to write to.
		Assert.Throws<Exception>(() => Written().Save());
		Assert.Throws<Exception>(() => new CXML(CXML.ESource.XMLString, "<r/>").Save());
	}
}
