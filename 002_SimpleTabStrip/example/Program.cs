// Example: builds a tab strip with three tabs, the second one selected, and prints its HTML.
// Run: mono 002_SimpleTabStrip/example/bin/Debug/net48/Example.exe
using System;
using System.Web.UI;
using SimpleTabStrip;

class Program
{
    static void Main()
    {
        var strip = new TabStrip { SelectedTab = 2 };
        string[] names = { "Home", "Moderate", "Admin" };
        for (int i = 0; i < names.Length; i++)
            strip.Tabs.Add(new TabButton { TabId = i + 1, Text = names[i], TabLink = "Default.aspx?TabId=" + (i + 1) });
        var writer = new HtmlTextWriter(Console.Out);
        strip.RenderControl(writer);
        writer.Flush();
        Console.WriteLine();
    }
}
