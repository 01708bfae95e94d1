using Core;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace Manager.View
{
    /// <summary>
    /// Interaction logic for MultiSelectComboBox.xaml
    /// </summary>
    public partial class MultiSelectComboBox : UserControl
    {
        /// <summary>
        /// Holds one Node per ItemsSource key; the drop-down binds to this collection, so checkbox
        /// state lives here rather than in SelectedItems.
        /// </summary>
        private ObservableCollection<Node> nodeCollection;

        public MultiSelectComboBox()
        {
            InitializeComponent();
            nodeCollection = new ObservableCollection<Node>();
        }
        /// <summary>
        /// This property holds the collection of ComboBox items that will be showed to the user
        /// </summary>

        public Dictionary<string, object> ItemsSource
        {
            get { return (Dictionary<string, object>)GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }

        /// <summary>
        /// This property holds the selected combobox items
        /// </summary>
        public Dictionary<string, object> SelectedItems
        {
            get { return (Dictionary<string, object>)GetValue(SelectedItemsProperty); }
            set { SetValue(SelectedItemsProperty, value); }
        }



        /// <summary>
        /// This property holds the current text of the combobox.
        /// </summary>
        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }
        /// <summary>
        /// This property holds the text shown when nothing is selected.
        /// </summary>
        public string DefaultText
        {
            get { return (string)GetValue(DefaultTextProperty); }
            set { SetValue(DefaultTextProperty, value); }
        }



        /// <summary>
        /// Property definition: ItemsSource
        /// </summary>
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register("ItemsSource", typeof(Dictionary<string, object>), typeof(MultiSelectComboBox), new FrameworkPropertyMetadata(null, new PropertyChangedCallback(OnItemsSourceChanged)));
        /// <summary>
        /// Property definition: SelectedItems
        /// </summary>
        public static readonly DependencyProperty SelectedItemsProperty = DependencyProperty.Register("SelectedItems", typeof(Dictionary<string, object>), typeof(MultiSelectComboBox), new FrameworkPropertyMetadata(null, new PropertyChangedCallback(OnSelectedItemsChanged)));
        /// <summary>
        /// Property definition: Text
        /// </summary>
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register("Text", typeof(string), typeof(MultiSelectComboBox), new UIPropertyMetadata(string.Empty));

        /// <summary>
        /// Property definition: DefaultText
        /// </summary>
        public static readonly DependencyProperty DefaultTextProperty = DependencyProperty.Register("DefaultText", typeof(string), typeof(MultiSelectComboBox), new UIPropertyMetadata(string.Empty));

        /// <summary>
        /// This method is triggered when the ItemsSource propert has been changed.
        /// </summary>
        /// <param name="d"></param>
        /// <param name="e"></param>
        private static void OnItemsSourceChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            MultiSelectComboBox multiselectcombobox = (MultiSelectComboBox)d;

            multiselectcombobox.BindItemsSource();
        }

        /// <summary>
        /// This method is triggered when the SelectedItems property has been changed.
        /// </summary>
        /// <param name="d"></param>
        /// <param name="e"></param>
        private static void OnSelectedItemsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            MultiSelectComboBox multiselectcombobox = (MultiSelectComboBox)d;
            multiselectcombobox.BindSelectedItems();
            multiselectcombobox.UpdateText();
        }




        private void CheckBox_Click(object sender, RoutedEventArgs e)
        {
            CheckBox dbc = (CheckBox)sender;

            // Clicking a checkbox inside the drop-down would otherwise let it close; forcing it
            // open keeps several picks in one visit.
            comboBox1.IsDropDownOpen = true; //This line solves the issue

            // The "Select All" entry is recognised only by its caption, so an item with that title
            // behaves as the toggle for every node.
            if (string.Equals(dbc.Content.ToString(), "Select All", StringComparison.InvariantCultureIgnoreCase))
            {

                if (dbc.IsChecked.Value)
                {
                    foreach (Node node in nodeCollection)
                    {
                        node.IsSelected = true;
                    }
                }
                else
                {
                    foreach (Node node in nodeCollection)
                    {
                        node.IsSelected = false;
                    }
                }
            }
            else
            {
                // Counts the checked real items, leaving out "Select All" itself.
                int selectnode = 0;
                foreach (Node node in nodeCollection)
                {
                    if (node.IsSelected && node.Title != "Select All")
                    {
                        selectnode++;
                    }
                }
                // When every node except "Select All" is checked, "Select All" turns on too; with
                // 5 nodes it takes 4 checked items. FirstOrDefault returns null if no "Select All"
                // node exists, and then there is nothing to toggle.
                Node selectAllNode = nodeCollection.FirstOrDefault(a => a.Title == "Select All");
                if (selectAllNode != null && selectnode == nodeCollection.Count - 1)
                {
                    selectAllNode.IsSelected = true;
                }
                else if (selectAllNode != null)
                {
                    selectAllNode.IsSelected = false;
                }
            }
            // SelectedItems is rebuilt before the text so the text reflects the same selection.
            UpdateSelectedItems();
            UpdateText();
        }

        /// <summary>
        /// When SelectedItems has been changed this method will update the nodeCollection
        /// </summary>
        private void BindSelectedItems()
        {
            // Each node is checked exactly when SelectedItems holds its title, and "Select All"
            // when every other node is; keys with no matching node are ignored.
            if (SelectedItems == null)
            {
                return;
            }
            foreach (Node node in nodeCollection.Where(a => a.Title != "Select All"))
            {
                node.IsSelected = SelectedItems.ContainsKey(node.Title);
            }
            Node selectAllNode = nodeCollection.FirstOrDefault(a => a.Title == "Select All");
            if (selectAllNode != null)
            {
                selectAllNode.IsSelected = nodeCollection.All(a => a == selectAllNode || a.IsSelected);
            }
        }

        /// <summary>
        /// Marks the nodes whose titles appear in the current text as selected.
        /// </summary>
        internal void SetCheckBoxes()
        {
            try
            {
                if (ItemsSource != null && Text != null)
                {
                    // Text holds titles joined by ", ", so each piece is matched
                    // case-insensitively after trailing spaces are cut; leading spaces stay and
                    // would block a match.
                    string[] textValue = Text.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (string _text in textValue)
                    {
                        foreach (var node in nodeCollection)
                        {
                            // Skips nodes that are already selected, so two pieces with the same
                            // title select at most two nodes with that title.
                            if (!node.IsSelected && node.Title.ToLower().TrimEnd() == _text.ToLower().TrimEnd())
                            {
                                node.IsSelected = true;
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.NewGuid(), "MultiSelectComboBox", "ToogleButton_checked", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Rewrites a Text set from outside (titles in any case, joined by ",") with each piece as
        /// its node's title, still joined by "," so SetCheckBoxes matches every piece.
        /// </summary>
        internal void FixUpTextDisplay()
        {
            if (Text == null)
                return;
            var titles = Text.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(t => nodeCollection.FirstOrDefault(n => string.Equals(n.Title.Trim(), t.Trim(), StringComparison.InvariantCultureIgnoreCase))?.Title ?? t.Trim());
            Text = string.Join(",", titles);
        }

        /// <summary>
        /// Rebuilds SelectedItems from the selected nodes
        /// </summary>
        internal void UpdateSelectedItems()
        {
            // A new dictionary is only assigned when none is bound, once it is filled; otherwise the
            // bound instance is cleared and refilled in place, which raises no property change.
            Dictionary<string, object> selectedItems = SelectedItems ?? new Dictionary<string, object>();
            selectedItems.Clear();
            foreach (Node node in nodeCollection)
            {
                // ItemsSource[node.Title] throws if a node title is missing from ItemsSource; the
                // Count check only guards the empty case. Add also throws on a repeated title.
                if (node.IsSelected && node.Title != "Select All" && ItemsSource.Count > 0)
                {
                    selectedItems.Add(node.Title, ItemsSource[node.Title]);
                }
            }
            SelectedItems = selectedItems;
        }

        /// <summary>
        /// When Itemsource has been changed this method will update the nodeCollection
        /// </summary>
        private void BindItemsSource()
        {
            // Replacing ItemsSource drops every previous node and its selection; selections are
            // only restored when SelectedItems changes later.
            nodeCollection.Clear();

            if (ItemsSource != null)
            {
                foreach (KeyValuePair<string, object> keyValue in ItemsSource)
                {
                    Node node = new Node(keyValue.Key);
                    nodeCollection.Add(node);
                }
            }
            // The combo box always gets the same collection instance; after the first call, later
            // updates reach it through collection notifications.
            comboBox1.ItemsSource = nodeCollection;
        }
        /// <summary>
        /// When SelectedItems has been changed this method will update the text field
        /// </summary>
        private void UpdateText()
        {
            if (SelectedItems != null)
            {
                StringBuilder displayText = new StringBuilder();
                foreach (Node node in nodeCollection)
                {
                    if (node.IsSelected && node.Title != "Select All")
                    {
                        displayText.Append(node.Title);
                        displayText.Append(", ");
                    }
                }

                // Each title is followed by ", ", so "A, B, " becomes "A, B" once the end space
                // and then the trailing comma are removed.
                Text = displayText.ToString().Trim().TrimEnd(',');
            }

            // An empty result, including when nothing is selected, shows DefaultText instead.
            if (String.IsNullOrEmpty(this.Text))
            {
                Text = DefaultText;
            }
        }
        /// <summary>
        /// Handles the toggle button checked event.
        /// </summary>
        /// <param name="sender">The object where the event handler is attached.</param>
        /// <param name="e">The event data.</param>
        private void ToogleButton_checked(object sender, RoutedEventArgs e)
        {
            try
            {
                // Runs when the drop-down opens, so nodes named in a Text set from outside show as
                // checked.
                if (ItemsSource != null && Text != null)
                {
                    string[] textValue = Text.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (string _text in textValue)
                    {
                        foreach (var node in nodeCollection)
                        {
                            if (!node.IsSelected && node.Title.ToLower().TrimEnd() == _text.ToLower().TrimEnd())
                            {
                                node.IsSelected = true;
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
               ErrorLogger.Instance().WriteError(Guid.NewGuid(), "MultiSelectComboBox", "ToogleButton_checked", new string[] { ex.Message });
            }
        }

        private void Popup_MouseLeave(object sender, MouseEventArgs e)
        {
            comboBox1.IsDropDownOpen = false;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Copies the application brush into local resources at load time, so XAML using it
                // picks up the current theme; later changes to the application resource are not
                // copied.
                this.Resources["SPInsightThemeBrush"] = Application.Current.Resources["SPInsightThemeBrush"];

            }
            catch (Exception ex)
            {
               ErrorLogger.Instance().WriteError(Guid.NewGuid(), "MultiSelectComboBox", "ToogleButton_checked", new string[] { ex.Message });
            }
        }
    }

    /// <summary>
    /// One drop-down entry; change notification on IsSelected keeps its checkbox in step when code
    /// selects or clears it.
    /// </summary>
    public class Node : INotifyPropertyChanged
    {
        private string _title;
        private bool _isSelected;

        public Node(string title)
        {
            Title = title;
        }

        public string Title
        {
            get { return _title; }
            set
            {
                _title = value;
                OnPropertyChanged("Title");
            }
        }

        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                _isSelected = value;
                OnPropertyChanged("IsSelected");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        protected void OnPropertyChanged(string name)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(name));
        }
    }
}
