/*
 * Checks how CXPath keeps its text: each level between slashes, with a leading and trailing slash,
 * and an empty path as an empty string. Levels are added with an optional index and removed from
 * the end, and CLevel splits name[index] into Name and Index.
 */
using Alneren.XML;
using Xunit;

public class CXPathTests
{
	[Fact]
	public void PathIsKeptWrappedInSlashes()
	{
		Assert.Equal("/a/b/", new CXPath("a/b").ToString);
		Assert.Equal("", new CXPath().ToString);
		Assert.Equal("/a/b", new CXPath("/a/b/").ToStringWithoutLastSlash);
		Assert.Equal("/a/b/c/", ("a" + new CXPath("b/c")).ToString);
	}

	[Fact]
	public void AddAndRemoveLevel()
	{
		CXPath path = new CXPath();
		path.AddLevel("a");
		path.AddLevel("b", 2);
		// An index of 0 is printed without brackets, the same as a level added without an index.
		path.AddLevel(new CXPath.CLevel("c", 0));
		Assert.Equal("/a/b[2]/c/", path.ToString);
		path.RemoveLevel();
		Assert.Equal("/a/b[2]/", path.ToString);
		path.RemoveLevel();
		Assert.Equal("/a/", path.ToString);
		path.RemoveLevel();
		Assert.Equal("", path.ToString);
	}

	[Fact]
	public void LevelAndLevelCountOnSeveralLevels()
	{
		CXPath path = new CXPath("/root/item[3]/name/");
		Assert.Equal(3, path.LevelCount);
		// Levels are numbered from 1, not 0.
		Assert.Equal("root", path.Level(1).XPath);
		Assert.Equal("item", path.Level(2).Name);
		Assert.Equal(3, path.Level(2).Index);
		Assert.Equal("name", path.Level(3).XPath);
	}

	[Fact]
	public void CLevelParsesAnIndex()
	{
		CXPath.CLevel level = new CXPath.CLevel("item[3]");
		Assert.Equal("item", level.Name);
		Assert.Equal(3, level.Index);
		Assert.Equal("item[3]", level.XPath);
		// A level written without brackets reports Index -1.
		Assert.Equal(-1, new CXPath.CLevel("item").Index);
	}
}
