/*
 * Tests drive a CategoryBar through its SelectedIndex property and its explicit mouse interface,
 * then check which categories are open, the selection, the Click events raised and the bounds
 * given to open clients. NewBar builds each bar and routes every Click event into a list the test
 * owns. Click sends a press and a release at the same point, the only sequence that activates a
 * caption.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DravoTec.WinForms.CategBar.Internal;
using Xunit;

namespace DravoTec.WinForms.CategBar.Tests
{
    public class CategoryBarTests
    {
        /// <summary>
        /// A WinXP bar of 160 x 300 with three categories of two items each, none open yet.
        /// </summary>
        private static CategoryBar NewBar(List<CategoryEventArgs> events)
        {
            // The 160 x 300 size feeds the layout figures the painter test checks.
            CategoryBar bar = new CategoryBar();
            bar.Size = new Size(160, 300);
            foreach (string title in new[] { "Readings", "Recorders", "Reports" })
            {
                Category category = bar.Categories.Add();
                category.Text = title;
                CategoryList list = new CategoryList(category);
                list.Items.Add().Text = title + " 1";
                list.Items.Add().Text = title + " 2";
                category.Client = list;
            }
            // Only mouse-driven activation raises CategoryChanged, so this list stays empty after
            // plain SelectedIndex assignments.
            bar.Click += (sender, e) => events.Add(e);
            return bar;
        }

        private static void Click(CategoryBar bar, int x, int y)
        {
            // The cast is needed because the bar implements the mouse handlers explicitly.
            IDockableBarMouse mouse = bar;
            mouse.OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, x, y, 0));
            mouse.OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, x, y, 0));
        }

        [Fact]
        public void ClickOnCollapsedHeaderOpensItAndClosesTheOtherOfItsGroup()
        {
            List<CategoryEventArgs> events = new List<CategoryEventArgs>();
            using (CategoryBar bar = NewBar(events))
            {
                // The setter activates with raise false, so no event is recorded here.
                bar.SelectedIndex = 0;
                Assert.Empty(events);

                // Layout (WinXP painter): captions 34 high, 36 apart; the open client takes the
                // rest, so the second header starts at y 220.
                Click(bar, 50, 230);

                // The press hits the collapsed caption of category 1, so downIndex is set. The
                // release at the same point activates it, which collapses the first active member
                // of its group, category 0.
                Assert.Equal(1, bar.SelectedIndex);
                Assert.Same(bar.Categories[1], bar.SelectedCategory);
                Assert.False(bar.Categories[0].Active);
                Assert.True(bar.Categories[1].Active);
                Assert.False(bar.Categories[2].Active);
                CategoryEventArgs e = Assert.Single(events);
                Assert.Equal(CategoryEvent.CategoryChanged, e.CategoryEvent);
                Assert.Same(bar.Categories[1], e.Category);
            }
        }

        [Fact]
        public void ReleaseOverAnotherHeaderCancelsTheClick()
        {
            List<CategoryEventArgs> events = new List<CategoryEventArgs>();
            using (CategoryBar bar = NewBar(events))
            {
                bar.SelectedIndex = 0;
                IDockableBarMouse mouse = bar;
                mouse.OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, 50, 230, 0));
                // The press records category 1. The release at y 265 falls inside the third
                // caption, which starts at 220 + 36 = 256, so the indexes differ and nothing is
                // activated.
                mouse.OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, 50, 265, 0));

                Assert.Equal(0, bar.SelectedIndex);
                Assert.True(bar.Categories[0].Active);
                Assert.Empty(events);
            }
        }

        [Fact]
        public void UngroupedCategoryTogglesAndKeepsTheSelection()
        {
            List<CategoryEventArgs> events = new List<CategoryEventArgs>();
            using (CategoryBar bar = NewBar(events))
            {
                foreach (Category category in bar.Categories)
                    category.Group = -1;

                // With every group set to -1, each assignment toggles its category instead of
                // closing the others, so categories 2 and 0 both end up open.
                bar.SelectedIndex = 2;
                bar.SelectedIndex = 0;
                Assert.True(bar.Categories[0].Active);
                Assert.True(bar.Categories[2].Active);
                Assert.Equal(0, bar.SelectedIndex);

                // Closing the selected one moves the selection to the last open category.
                bar.SelectedIndex = 0;
                // Assigning 0 again hits an active ungrouped category, so it collapses and the
                // last still-active index becomes the selection.
                Assert.False(bar.Categories[0].Active);
                Assert.Equal(2, bar.SelectedIndex);
            }
        }

        [Fact]
        public void WinXPPainterLaysTheOpenClientBetweenTheHeaders()
        {
            List<CategoryEventArgs> events = new List<CategoryEventArgs>();
            using (CategoryBar bar = NewBar(events))
            {
                bar.SelectedIndex = 0;

                // Gaps of 8 left and right, 1 on top and 8 below leave 144 x 291; three captions
                // of 36 leave 183 for the open client, which starts below its 34-pixel caption and
                // is inset by one pixel.
                ICategory client = bar.Categories[0].Client;
                // Each value is the shared area less a one-pixel inset on both sides: 8 + 1 gives
                // x 9, 1 + 34 + 1 gives y 36, 144 - 2 gives 142 and 183 - 2 gives 181.
                Assert.Equal(new Rectangle(9, 36, 142, 181), client.Bounds);

                // A smaller bar shares less.
                bar.Size = new Size(160, 200);
                bar.SelectedIndex = 1;
                // A height of 200 leaves 191; three captions of 36 leave 83, minus the inset gives
                // 81. Category 0 is now collapsed, so the second caption starts at 1 + 36 = 37.
                Assert.Equal(new Rectangle(9, 36 + 36, 142, 81), bar.Categories[1].Client.Bounds);
            }
        }

        [Fact]
        public void SelectedIndexMinusOneClearsTheSelection()
        {
            List<CategoryEventArgs> events = new List<CategoryEventArgs>();
            using (CategoryBar bar = NewBar(events))
            {
                bar.SelectedIndex = 0;
                // A negative index only resets the selection and repaints; category 0 keeps its
                // Active flag.
                bar.SelectedIndex = -1;

                Assert.Equal(-1, bar.SelectedIndex);
                Assert.Null(bar.SelectedCategory);
            }
        }

        [Fact]
        public void RemovingTheClientOfTheOpenCategoryCollapsesIt()
        {
            List<CategoryEventArgs> events = new List<CategoryEventArgs>();
            using (CategoryBar bar = NewBar(events))
            {
                bar.SelectedIndex = 0;
                bar.Categories[0].Client = null;

                Assert.Null(bar.Categories[0].Client);
                Assert.False(bar.Categories[0].Active);
            }
        }
    }
}
