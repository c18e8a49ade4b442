/*
 * Lays out a row of tabs in a grid, one equal-width column per dictionary entry, in enumeration
 * order. Tapping a tab sets SelectedItem, which looks up the tab's key by position and raises the
 * click event. The handler first restyles the active tab as inactive and the tapped one as active,
 * swapping icons to match, and then notifies subscribers. The TabNotActive and TabActived styles
 * must exist in the application resources before a TabView is created.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;

namespace EVSAVIK
{
    public class TabView : Grid
    {
        public Color DotColor { get; set; }
        public double DotSize { get; set; }
        Style NotActive = (Style)Application.Current.Resources["TabNotActive"];
        Style Actived = (Style)Application.Current.Resources["TabActived"];

        public TabView(IDictionary<string, TabItem> tabs)
        {
            TabItems = tabs;
            this.HorizontalOptions = LayoutOptions.FillAndExpand;
            this.VerticalOptions = LayoutOptions.FillAndExpand;
            this.Padding = new Thickness(0, 0, 0, 0);
            this.Margin = new Thickness(0, 0, 0, 0);
            DotColor = Color.Black;
            this.BackgroundColor = Color.White;

            // Add elements to the grid
            foreach (var tabItem in tabs.Values)
            {
                // Layout the tabs
                int index = this.Children.Count;
                // add element
                this.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                
                // index is the child count before this tab is added, so tabs get 0, 1, 2 in order.
                // Each closure keeps its own copy, which is also the tab's column.
                TapGestureRecognizer tap = new TapGestureRecognizer();
                tap.Command = new Command(() =>
                {
                    SelectedItem = TabItems.ElementAt(index).Value;

                });
                tabItem.GestureRecognizers.Add(tap);
                this.Children.Add(tabItem, index, 0);
            }
        }
        #region TabItemClickEvent

        public delegate void TabItemClickEventHandler(object sender, TabEventArgs e);

        public event TabItemClickEventHandler TabItemClickEvent;

        /// <summary>
        /// Every tab needs a Label, an Icon and an iconsFile, because both steps below dereference
        /// them.
        /// </summary>
        protected virtual void OnTabItemClickEvent(TabEventArgs e)
        {
            // Only the first tab not using the inactive style is reset, which relies on at
            // most one tab being active at a time.
            foreach (var item in TabItems.Values)
            {
                if (item.Label.Style != NotActive)
                {
                    item.Label.Style = NotActive;
                    item.Icon.Source = ImageSource.FromFile(item.iconsFile.NotActiveFile);
                    break;
                }
            }
            // Tapping the already active tab resets it in the loop above and then re-activates it
            // here, so it stays active and the event still fires.
            if (e.TabItem.Label.Style == NotActive)
            {
                e.TabItem.Label.Style = Actived;
                e.TabItem.Icon.Source = ImageSource.FromFile(e.TabItem.iconsFile.ActivedFile);
            }
            TabItemClickEvent?.Invoke(this, e);
        }

        public class TabEventArgs : EventArgs
        {

            public readonly TabItem TabItem;

            public readonly String Key;

            public TabEventArgs(TabItem tab, String key)
            {
                this.TabItem = tab;
                this.Key = key;
            }

        }
        #endregion

        public void RaiseEvent(TabItem item, String key)
        {
            var tabEvent = new TabEventArgs(item, key);
            this.OnTabItemClickEvent(tabEvent);

        }

        public IDictionary<string, TabItem> TabItems { get; set; }

        /// <summary>
        /// This is -1 when SelectedItem isn't one of TabItems' values. The SelectedItem setter
        /// needs a member value, because it uses this index to fetch the key.
        /// </summary>
        public int SelectIndex { get { return TabItems.Values.ToList().IndexOf(SelectedItem); } }


        private TabItem selectedItem;
        public TabItem SelectedItem { get { return selectedItem; }
            set
            {
                selectedItem = value;
                var key = TabItems.ElementAt(SelectIndex).Key;
                RaiseEvent(selectedItem, key);
            }
        }
    }
}
