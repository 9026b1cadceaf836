/*
 * Renders TabStrip controls to strings through an HtmlTextWriter and checks the markup with
 * regular expressions. The tests check that each tab becomes a link and that only the tab whose
 * TabId equals SelectedTab is marked. They also check that TabCollection removes tabs by position.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Web.UI;
using NUnit.Framework;
using SimpleTabStrip;

public class TabStripTests
{
    static TabButton Tab(int id, string text)
    {
        return new TabButton { TabId = id, Text = text, TabLink = "Default.aspx?TabId=" + id };
    }

    static string Render(TabStrip strip)
    {
        var text = new StringWriter();
        strip.RenderControl(new HtmlTextWriter(text));
        return text.ToString();
    }

    [Test]
    public void RendersEveryTabAsALinkAndMarksOnlyTheSelectedOne()
    {
        var strip = new TabStrip { SelectedTab = 2 };
        strip.Tabs.Add(Tab(1, "Home"));
        strip.Tabs.Add(Tab(2, "Moderate"));
        strip.Tabs.Add(Tab(3, "Admin"));
        string html = Render(strip);

        StringAssert.Contains("class=\"TabStrip\"", html);
        foreach (var id in new[] { 1, 2, 3 })
            StringAssert.Contains("href=\"Default.aspx?TabId=" + id + "\"", html);
        // Captures the href of each link inside a cell whose class is SelectedTab, so both the
        // count and the target of selected tabs can be checked.
        var selected = Regex.Matches(html, "class=\"SelectedTab\"[^>]*><a href=\"([^\"]*)\"");
        Assert.AreEqual(1, selected.Count);
        Assert.AreEqual("Default.aspx?TabId=2", selected[0].Groups[1].Value);
        // The two other tabs, then the filler cell that takes the rest of the row.
        Assert.AreEqual(2, Regex.Matches(html, "class=\"Tab\"[^>]*><a ").Count);
        // Three tab cells plus the filler cell make four.
        Assert.AreEqual(4, Regex.Matches(html, "<td").Count);
    }

    [Test]
    public void NoTabIsSelectedWhenNoneHasTheSelectedId()
    {
        // No tab has TabId 9, so no cell may get the SelectedTab class.
        var strip = new TabStrip { SelectedTab = 9 };
        strip.Tabs.Add(Tab(1, "Home"));
        StringAssert.DoesNotContain("SelectedTab", Render(strip));
    }

    [Test]
    public void TabsAreAddedCountedAndRemovedByPosition()
    {
        var tabs = new TabCollection();
        tabs.Add(Tab(10, "A"));
        tabs.Add(Tab(20, "B"));
        tabs.Add(Tab(30, "C"));
        Assert.AreEqual(3, tabs.Count());
        // Position 1 is "B", not a TabId, so "A" and "C" remain.
        tabs.RemoveTab(1);
        Assert.AreEqual(new[] { "A", "C" }, Array.ConvertAll(tabs.ToTabArray(), t => t.Text));
        // With two tabs left, position 2 is past the end.
        Assert.Throws<ArgumentOutOfRangeException>(() => tabs.RemoveTab(2));
    }
}
