/*
 * Renders a horizontal tab bar as a single-row HTML table. TabStrip keeps its tabs in a
 * TabCollection of TabButton values. At render time it copies them to an array and turns each into
 * a link cell whose CSS class depends on whether its TabId equals SelectedTab. A final full-width
 * cell fills the remainder of the row.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Collections;
using System.ComponentModel;
using System.Security.Permissions;

namespace SimpleTabStrip
{
    [DefaultProperty("Tabs"), 
    ToolboxData("<{0}:TabStrip runat=server></{0}:TabStrip>")]
    public class TabStrip : System.Web.UI.WebControls.WebControl
    {
        public SimpleTabStrip.TabCollection Tabs;
        public int SelectedTab;

        public TabStrip()
        {
            this.Tabs = new SimpleTabStrip.TabCollection();
        }

        protected override void Render(HtmlTextWriter output)
        {
            Table myTable;
            TableRow myTableRow;
            TableCell myNormalCell, myFinalCell;
            SimpleTabStrip.TabButton[] myTabs = this.Tabs.ToTabArray();

            myTable = new Table();
            myTableRow = new TableRow();

            myTable.CssClass = "TabStrip";
            myTable.CellPadding = 3;
            myTable.CellSpacing = 0;

            foreach(SimpleTabStrip.TabButton myTab in myTabs)
            {
                myNormalCell = new TableCell();
                myNormalCell.Text = System.String.Format(@"<a href=""{0}"" class=""MenuLink"">{1}</a>", myTab.TabLink, myTab.Text);
                myNormalCell.Width = Unit.Pixel(50);

                // Matching is by TabId, not position: with SelectedTab = 2, the tab whose TabId is
                // 2 is highlighted wherever it sits. Every tab sharing that id is highlighted, and
                // none is if no id matches.
                if (myTab.TabId == SelectedTab) {
                    myNormalCell.CssClass = "SelectedTab";
                } else {
                    myNormalCell.CssClass = "Tab";
                }
                
                myTableRow.Cells.Add(myNormalCell);
            }

            // Its 100% width takes up the leftover row width, so the 50-pixel tab cells stay
            // narrow at the left.
            myFinalCell = new TableCell();
            myFinalCell.Width = Unit.Percentage(100);
            myFinalCell.CssClass = "Tab";
            myTableRow.Cells.Add(myFinalCell);

            myTable.Rows.Add(myTableRow);
            myTable.RenderControl(output);
        }
    }

    #region TabCollection Class
    public class TabCollection
    {
        private ArrayList Tabs;

        public TabCollection()
        {
            this.Tabs = new ArrayList();
        }

        public object Add(SimpleTabStrip.TabButton Tab)
        {
            this.Tabs.Add(Tab);
            return null;
        }

        public void RemoveTab(int index)
        {
            // Throws ArgumentOutOfRangeException unless index is between 0 and Count() - 1.
            this.Tabs.RemoveAt(index);
        }

        public int Count()
        {
            return this.Tabs.Count;
        }

        public SimpleTabStrip.TabButton[] ToTabArray()
        {
            // The typed copy cannot fail on element type, because Add only accepts TabButton.
            return (SimpleTabStrip.TabButton[]) this.Tabs.ToArray(typeof(SimpleTabStrip.TabButton));
        }
    }
    #endregion

    #region Structures for containing data

    /// <summary>
    /// A value type, so Add stores a boxed copy, and later changes to the caller's variable do not
    /// reach the collection.
    /// </summary>
    public struct TabButton
    {
        public string Text;
        public string TabLink;
        public int TabId;
    }
    #endregion
}
