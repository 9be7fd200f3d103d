/*
 * Extends a Silverlight DataPager into a templated control that finds the first DataGrid under its
 * own visual parent. It wraps the data in one PagedCollectionView that the pager and the grid
 * share, and adds right-click menus for filtering and grouping by column. OnApplyTemplate must run
 * first: it resolves the template parts, wires their events, links the grid and then restores
 * per-user display settings (language, page size, row colour, grid lines, pager mode) from
 * isolated storage. The right-click handlers save the clicked column and value in ItemField,
 * ItemTitle, ItemValue and DisplayValue for the menu handler to use later. When an entity set and
 * a template entity are supplied, a blank copy of the entity is kept in the set as an add-new row,
 * and committed row edits are submitted through the domain context.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Shapes;
using System.Windows.Data;
using System.Linq.Expressions;
using System.Reflection;
using System.ComponentModel;
using System.Windows.Media.Imaging;
using System.ServiceModel.DomainServices.Client;
using System.Runtime.Serialization;
using System.IO;
using System.IO.IsolatedStorage;

namespace MyDataPager
{
    [TemplatePart(Name = "MyBusyIndicator", Type = typeof(BusyIndicator))]
    [TemplatePart(Name = "ComboAlternateRow", Type = typeof(ComboBox))]
    [TemplatePart(Name = "GridToolsOptions", Type = typeof(DomainUpDown))]
    [TemplatePart(Name = "ComboPageSize", Type = typeof(ComboBox))]
    [TemplatePart(Name = "Localised", Type = typeof(ComboBox))]
    [TemplatePart(Name = "ComboGridLines", Type = typeof(ComboBox))]
    [TemplateVisualState(Name = "ExpandTools", GroupName = "VstatesTools")]
    [TemplateVisualState(Name = "CollapseTools", GroupName = "VstatesTools")]
    [TemplatePart(Name = "CtlDisplay", Type = typeof(Grid))]
    [TemplatePart(Name = "ComboBoxColor", Type = typeof(ComboBox))]
    [TemplatePart(Name = "ComboPagerDisplay", Type = typeof(ComboBox))]
    [TemplatePart(Name = "ToggleTools", Type = typeof(System.Windows.Controls.Primitives.ToggleButton))]
    [TemplatePart(Name = "MyDataPager", Type = typeof(DataPager))]
    public partial class xDataPager : Control, INotifyPropertyChanged
    {
        /// <summary>
        /// Template parts resolved in SetxDataPagerControlReferences. The 'as' casts leave a field
        /// null when the template lacks that part, and SetCallActions uses these without checking,
        /// so the template must supply every part listed in the TemplatePart attributes.
        /// </summary>
        private DataPager MyDataPager;
        private Grid CtlDisplay;
        private System.Windows.Controls.Primitives.ToggleButton ToggleTools;
        private DomainUpDown GridToolsOptions;
        private ComboBox ComboBoxColor;
        private ComboBox ComboAlternateRow;
        private ComboBox ComboGridLines;
        private ComboBox ComboPagerDisplay;
        private ComboBox ComboPageSize;
        private ComboBox Localised;
        private BusyIndicator MyBusyIndicator;

        /// <summary>
        /// The blank add-new row: a serialized copy of xEntity that AddNewRecord places in
        /// xEntitySet. RowEditEnded compares each committed row with this reference to tell the
        /// add-new row from ordinary rows.
        /// </summary>
        public Entity addRowBoundItem;

        /// <summary>
        /// True only while retreiveToolSetting restores saved settings. Every combo
        /// SelectionChanged handler returns early while it is set, so selections made by the
        /// restore are neither saved again nor applied a second time.
        /// </summary>
        private bool DoingToolsSetup = false;
        /// <summary>
        /// The first DataGrid found beneath this pager's visual parent. It stays null until
        /// LocateDataGrid finds one, and grid events, settings and filtering are not set up until
        /// then.
        /// </summary>
        private DataGrid LinkedDataGrid;
        /// <summary>
        /// Groupings added through the menu, each pairing the grouped property path with the column
        /// header text. Menu captions are built from this list, while MyView.GroupDescriptions
        /// holds the live grouping.
        /// </summary>
        private List<GroupDetails> MyGroupby = new List<GroupDetails>();
        /// <summary>
        /// Active filters in the order they were added. ApplyFilters folds their predicates into
        /// MyView.Filter, and each entry carries the field it filters and a sequence number used
        /// when removing it.
        /// </summary>
        private List<FilterDetails> MyFilters = new List<FilterDetails>();
        /// <summary>
        /// Passed from the menu handler to FilterDataColumn, where it selects both the caption
        /// format and the predicate builder that runs.
        /// </summary>
        private enum FilterType
        {
            Equal = 0,
            NotEqual = 1,
            Contains = 2
        }
        /// <summary>
        /// Sequence counter for FilterDetails entries. It is incremented before each new filter, so
        /// the first filter gets 1, and it goes back to 0 only when the filter list empties, which
        /// keeps numbers unique among the filters present.
        /// </summary>
        int FilterCount = 0;
        /// <summary>
        /// Registered with a null default. Every change runs SourceChanged, which rebuilds the
        /// shared view from the new collection.
        /// </summary>
        public static readonly DependencyProperty SourceProperty = DependencyProperty.Register("Source", typeof(System.Collections.IEnumerable), typeof(xDataPager), new PropertyMetadata(null, new PropertyChangedCallback(SourceChanged)));
        /// <summary>
        /// Context whose pending changes are submitted after a committed row edit; while it is
        /// null, RowEditEnded does nothing.
        /// </summary>
        private DomainContext _mydomaincontext = null;
        private bool _allowFilter = true;
        private bool _allowGroupby = true;
        /// <summary>
        /// State handed from the right-click handlers to MenuCalled_Click. ItemField is the bound
        /// property path of the clicked column and ItemTitle its header text, later rewritten into
        /// a filter caption. ItemValue is the clicked cell's value as text and DisplayValue the
        /// text shown for it in captions.
        /// </summary>
        private string ItemField = null;
        private string ItemTitle = null;
        private string ItemValue = null;
        private string DisplayValue = null;

        /// <summary>
        /// Compiled getter that reads ItemField from an item of the row type, boxed to object. It
        /// is rebuilt at the start of each FilterDataColumn call.
        /// </summary>
        private Func<object, object> _boundColumnPropertyAccessor = null;
        /// <summary>
        /// These flags are read when the template is applied. _hidePager and _hidetools only set
        /// visibility in SetxDataPagerControlReferences, so changing them afterwards has no effect
        /// until the template is applied again.
        /// </summary>
        private bool _altRowColour = false;
        private bool _hidePager = false;
        private bool _hidetools = false;
        /// <summary>
        /// Language choice. retreiveToolSetting maps each member to the tag strings '1' to '4' that
        /// UpdateLocalised and the Localised combo use.
        /// </summary>
        public enum LocalisedItems
        {
            English_UK = 1,
            English_USA = 2,
            French = 3,
            German = 4
        }

        /// <summary>
        /// Language used when no choice is stored under ToplName; a stored selection overrides it.
        /// </summary>
        private LocalisedItems mylocalisedValue = LocalisedItems.English_UK;

        /// <summary>
        /// Context menu being built or shown. Each right click replaces it with a new menu, and
        /// MenuCalled_Click sets it back to null after an item is handled.
        /// </summary>
        System.Windows.Controls.ContextMenu cMenu = null;
        /// <summary>
        /// Click position in root-visual coordinates, saved so DisplayConTextMenu can place the
        /// menu at the pointer.
        /// </summary>
        private double ItemX;
        private double ItemY;

       #region Localized vars
        /// <summary>
        /// Caption fragments for the menus. These defaults are overwritten by whichever LocalisedN
        /// method UpdateLocalised selects, so a caption change must be made in both places.
        /// </summary>
        string zContains = "Filter contains: ";
        string zFilter = "Filter";
        string zfor = "for";
        string zexclude = "exclude";
        string zClearFiltersOn = "Clear filters on";
        string zGroupBy = "Group by";
        string zClearGroupBy = "Clear Group by";
          string zClearFilter = "Clear Filters";
          string zClearAllGroupBy = "Clear all Group by";
        #endregion

        /// <summary>
        /// Application-wide isolated storage settings. It is null in the designer, so no settings
        /// are read or written there.
        /// </summary>
        IsolatedStorageSettings localStorage;

        #region Constructor & Controls
        /// <summary>
        /// Ties the control to its default style so that the template defining the named parts is
        /// applied.
        /// </summary>
        public xDataPager()
        {
            DefaultStyleKey = typeof(xDataPager);
        }
        /// <summary>
        /// Entry point for all setup: part references must be resolved before SetCallActions wires
        /// events and links the grid. localStorage is assigned only after that, so the settings
        /// restore inside SetCallActions finds it null on first application and GetSettings fetches
        /// the store itself.
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            SetxDataPagerControlReferences();
            SetCallActions();
            if (System.ComponentModel.DesignerProperties.IsInDesignTool)
                localStorage = null;
            else
                localStorage = IsolatedStorageSettings.ApplicationSettings;
        }
        /// <summary>
        /// Looks up every named part. MyDataPager and CtlDisplay are used straight away for the
        /// hide flags, so those two must exist or this throws.
        /// </summary>
        private void SetxDataPagerControlReferences()
        {
            this.MyDataPager = base.GetTemplateChild("MyDataPager") as DataPager;
            CtlDisplay = base.GetTemplateChild("CtlDisplay") as Grid;
            if (_hidePager)
                this.MyDataPager.Visibility = System.Windows.Visibility.Collapsed;
            else
                this.MyDataPager.Visibility = System.Windows.Visibility.Visible;
            if (_hidetools)
                CtlDisplay.Visibility = System.Windows.Visibility.Collapsed;
            else
                CtlDisplay.Visibility = System.Windows.Visibility.Visible;
            ToggleTools = base.GetTemplateChild("ToggleTools") as System.Windows.Controls.Primitives.ToggleButton;
            GridToolsOptions = base.GetTemplateChild("GridToolsOptions") as DomainUpDown;
            ComboBoxColor = base.GetTemplateChild("ComboBoxColor") as ComboBox;
            ComboAlternateRow = base.GetTemplateChild("ComboAlternateRow") as ComboBox;
            ComboGridLines = base.GetTemplateChild("ComboGridLines") as ComboBox;
            ComboPagerDisplay = base.GetTemplateChild("ComboPagerDisplay") as ComboBox;
            ComboPageSize = base.GetTemplateChild("ComboPageSize") as ComboBox;
            Localised = base.GetTemplateChild("Localised") as ComboBox;
            MyBusyIndicator = base.GetTemplateChild("MyBusyIndicator") as BusyIndicator;
        }
        /// <summary>
        /// Wires the part events, points the pager at the current view, then links the grid. If no
        /// DataGrid sits under the parent, it returns before grid events, saved settings and the
        /// busy indicator are set up, so those stay at their template defaults.
        /// </summary>
        private void SetCallActions()
        {
            ToggleTools.Checked += new RoutedEventHandler(ToggleTools_Checked);
            ToggleTools.Unchecked += new RoutedEventHandler(ToggleTools_Unchecked);
            GridToolsOptions.ValueChanged += new RoutedPropertyChangedEventHandler<object>(GridToolsOptions_ValueChanged);
            ComboBoxColor.SelectionChanged += new SelectionChangedEventHandler(ComboBoxColor_SelectionChanged);
            ComboAlternateRow.SelectionChanged += new SelectionChangedEventHandler(ComboAlternateRow_SelectionChanged);
            ComboGridLines.SelectionChanged += new SelectionChangedEventHandler(ComboGridLines_SelectionChanged);
            ComboPagerDisplay.SelectionChanged += new SelectionChangedEventHandler(ComboPagerDisplay_SelectionChanged);
            ComboPageSize.SelectionChanged += new SelectionChangedEventHandler(ComboPageSize_SelectionChanged);
            Localised.SelectionChanged += new SelectionChangedEventHandler(Localised_SelectionChanged);

            this.MyDataPager.MouseRightButtonDown += new MouseButtonEventHandler(MyDataPager_MouseRightButtonDown);

            // MyView is still null here when Source was set before a grid could be found; the
            // SetDataLink call below then assigns the pager source again.
            this.MyDataPager.Source = MyView;

            LocateDataGrid();
            if (LinkedDataGrid == null)
                return;
            // A Source set before the pager was in the visual tree found no grid to link to.
            if (MyView == null && Source != null)
                SetDataLink(Source);
            // Right clicks on the grid drive the filter and group menus, and RowEditEnded drives
            // submission to the domain context.
            LinkedDataGrid.MouseRightButtonDown += new MouseButtonEventHandler(dataGrid_MouseRightButtonDown);
            LinkedDataGrid.RowEditEnded += new EventHandler<DataGridRowEditEndedEventArgs>(LinkedDataGrid_RowEditEnded);
            // Restores saved display settings now that a grid exists to receive them.
            SetupGridTools();
            // Applies a busy state that was set before the template existed, since BusyChanged
            // returns early while MyBusyIndicator is null.
            if (xIsBusy)
                MyBusyIndicator.Visibility = System.Windows.Visibility.Visible;
            else
                MyBusyIndicator.Visibility = System.Windows.Visibility.Collapsed;
        }
        /// <summary>
        /// The search starts from this control's visual parent, so the grid must be that parent, a
        /// sibling, or a descendant of the parent; the first match in depth-first child order wins.
        /// </summary>
        private void LocateDataGrid()
        {
            DependencyObject td = VisualTreeHelper.GetParent(this);
            // Find the datagrid below the parent of this pager
            LinkedDataGrid = FindControl<DataGrid>(td as UIElement, typeof(DataGrid));
            if (LinkedDataGrid == null)
                return;
            LinkedDataGrid.HeadersVisibility = DataGridHeadersVisibility.All;
        }
        /// <summary>
        /// Depth-first search through visual children that matches on exact runtime type, so a
        /// subclass of targetType is not found. Returns null for a null parent or when nothing
        /// matches; children that are not UIElements arrive as null and are skipped.
        /// </summary>
        public T FindControl<T>(UIElement parent, Type targetType) where T : FrameworkElement
        {
            if (parent == null)
                return null;

            // The cast to T succeeds only when targetType is T or derives from it.
            if (parent.GetType() == targetType)
            {
                return (T)parent;
            }

            T result = null;
            int count = VisualTreeHelper.GetChildrenCount(parent);
            for (int i = 0; i < count; i++)
            {
                UIElement child = VisualTreeHelper.GetChild(parent, i) as UIElement;

                if (FindControl<T>(child, targetType) != null)
                {
                    result = FindControl<T>(child, targetType);
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Gets or sets the collection of data
        /// </summary>
        /// <value>The list of items for paging</value>
        public System.Collections.IEnumerable Source
        {
            get
            {
                return (System.Collections.IEnumerable)GetValue(SourceProperty);
            }
            set
            {
                SetValue(SourceProperty, value);
            }
        }

        /// <summary>
        /// Notifies when the source changes
        /// </summary>
        /// <param name="sender">The pager</param>
        /// <param name="args">The list of items</param>
        public static void SourceChanged(object sender, DependencyPropertyChangedEventArgs args)
        {
            // Rebuilds the view from the new value and clears EntityDataName, so the row type is
            // read again from the data on the next cell right click.
            xDataPager MyPager = sender as xDataPager;

            MyPager.SetDataLink((System.Collections.IEnumerable)args.NewValue);
            MyPager.EntityDataName = null;
        }
        /// <summary>
        /// Point both pager control and datagrid to the same data source (PagedCollectionView)
        /// </summary>
        /// <param name="MyData"></param>
        private void SetDataLink(System.Collections.IEnumerable MyData)
        {
            // Source may arrive before the pager is in the visual tree. With no grid, nothing is
            // linked here, and SetCallActions tries again later while MyView is still null.
            if (LinkedDataGrid == null)
                LocateDataGrid();
            if (LinkedDataGrid == null)
                return;

            // Pager and grid share one PagedCollectionView, so paging, sorting, grouping and
            // filters apply to both. MyView is not a dependency property, so the change is
            // announced explicitly.
            MyView = new PagedCollectionView(MyData);
            OnPropertyChanged("MyView");
            if (this.MyDataPager != null)
                this.MyDataPager.Source = MyView;
            LinkedDataGrid.ItemsSource = MyView;
            // A page size of 0 turns paging off, so 50 is used as the default; a saved page size
            // can later replace it.
            if (MyView.PageSize == 0)
                MyView.PageSize = 50;
            // Adds the blank add-new row, but only when both xEntitySet and xEntity are set.
            AddNewRecord();
        }
        /// <summary>
        /// Takes the runtime type of the first item in the grid's items as the row type used to
        /// build filter expressions. Returns false for a null or empty source, which stops the cell
        /// menu. Every item is expected to share that type.
        /// </summary>
        private bool SetEntityDataName()
        {
            // ** Get Named Type of DataModel -- linkeddatagird.itemssource as PagedCollectionView
            if (LinkedDataGrid.ItemsSource == null)
                return false;
            foreach (Object o in LinkedDataGrid.ItemsSource)
            {
                EntityDataName = o.GetType();
                return true;
            }
            return false;
        }
        /// <summary>
        /// Link PageCollectionView from the datagrids ItemsSource 
        /// </summary>
        /// <returns></returns>
        private bool LinkToItemSource()
        {
            // Fallback for grids bound in markup: wraps the grid's own ItemsSource in a view,
            // rebinds pager and grid to it and adds the blank row. Returns false when the grid has
            // no items source.
            if (LinkedDataGrid.ItemsSource == null)
                return false;
            MyView = new PagedCollectionView(LinkedDataGrid.ItemsSource);
            OnPropertyChanged("MyView");
            this.MyDataPager.Source = MyView;
            LinkedDataGrid.ItemsSource = MyView;
            AddNewRecord();
            return true;   
        }
        /// <summary>
        /// Entity set that receives the blank add-new row. Both this and xEntity must be non-null
        /// for any add-new behaviour.
        /// </summary>
        public EntitySet xEntitySet { get; set; }

        /// <summary>
        /// Template entity. Each add-new row is a fresh serialized copy, so edits never touch this
        /// instance.
        /// </summary>
        public Entity xEntity { get; set; }
      
        /// <summary>
        /// Adds a fresh copy of xEntity to the set and remembers it in addRowBoundItem. The earlier
        /// reference is overwritten, not removed from the set.
        /// </summary>
        private void AddNewRecord()
        {
            if (xEntitySet == null)
                return;
            if (xEntity == null)
                return;
            addRowBoundItem = DataContractSerialization(xEntity);
            xEntitySet.Add(addRowBoundItem);
        }
        /// <summary>
        /// Does what AddNewRecord does, then selects the new row, moves to the first column,
        /// scrolls to it and opens it for editing, so entry can continue straight into the next
        /// blank row. The grid needs at least one column.
        /// </summary>
        private void AddAdditionalNewRecord()
        {
            if (xEntitySet == null)
                return;
            if (xEntity == null)
                return;
            addRowBoundItem = DataContractSerialization(xEntity);
            xEntitySet.Add(addRowBoundItem);
            LinkedDataGrid.SelectedItem = addRowBoundItem;
            LinkedDataGrid.CurrentColumn = LinkedDataGrid.Columns[0];
            LinkedDataGrid.ScrollIntoView(addRowBoundItem, LinkedDataGrid.CurrentColumn);
            LinkedDataGrid.BeginEdit();
        }
        /// <summary>
        /// Takes the current add-new row out of the set before a submit, so the untouched blank
        /// copy is not sent along with the other changes.
        /// </summary>
        private void RemoveBlankRow()
        {
            if (xEntitySet == null)
                return;
            if (xEntity == null)
                return;
            xEntitySet.Remove(addRowBoundItem);
        }

        /// <summary>
        /// Deep copy made by writing the object to a memory stream with DataContractSerializer and
        /// reading it back. The result is a new instance of the same runtime type carrying the
        /// serialized members; the type must be serializable by that serializer.
        /// </summary>
        private static T DataContractSerialization<T>(T obj)
        {

            DataContractSerializer ds = new DataContractSerializer(obj.GetType());

            MemoryStream ms = new MemoryStream();
            ds.WriteObject(ms, obj);
            // Rewinds the stream; without this, ReadObject would start at the end of the written
            // data.
            ms.Position = 0;
            T Output = (T)ds.ReadObject(ms);
            return Output;
        }
        #endregion
        #region Class wide Vars
        private PagedCollectionView _myDataView;
        /// <summary>
        /// Shared view over the data. It is null until SetDataLink or LinkToItemSource runs, and
        /// the filter, group and page-size code expects it to be set.
        /// </summary>
        private PagedCollectionView MyView
        {
            get { return _myDataView; }
            set { _myDataView = value; }
        }
        /// <summary>
        /// Runtime type of the grid's items, set by SetEntityDataName on each cell right click and
        /// used to build the property expressions for filters.
        /// </summary>
        private Type EntityDataName;
        #endregion
        #region properties
        public DomainContext xDomainContext
        {
            get
            {
                return _mydomaincontext;
            }
            set
            {
                _mydomaincontext = value;
            }
        }
        /// <summary>
        /// Read at right-click time, so a change affects the next cell menu. When false, cell
        /// clicks show no menu at all.
        /// </summary>
        public bool xFilterOption
        {
            get
            {
                return _allowFilter;
            }
            set
            {
                _allowFilter = value;
            }
        }
        /// <summary>
        /// When false, right clicks on column headers show no menu; the group items in cell menus
        /// and on group headers are still offered.
        /// </summary>
        public bool xGroupbyOption
        {
            get
            {
                return _allowGroupby;
            }
            set
            {
                _allowGroupby = value;
            }
        }
        /// <summary>
        /// Starting alternating-row choice; a value saved for the enclosing control overrides it
        /// when the tools are set up.
        /// </summary>
        public bool xAlternatingRowsDifferent
        {
            get
            {
                return _altRowColour;
            }
            set
            {
                _altRowColour = value;
            }
        }
        public bool xHidePager
        {
            get
            {
                return _hidePager;
            }
            set
            {
                _hidePager = value;
            }
        }
        public bool xHideTools
        {
            get
            {
                return _hidetools;
            }
            set
            {
                _hidetools = value;
            }
        }
        public LocalisedItems xLocalisation
        {
            get
            {
                return mylocalisedValue;
            }
            set
            {
                mylocalisedValue = value;
            }
        }

        /// <summary>
        /// Backed by IsBusyProperty. The busy indicator follows it through BusyChanged and is also
        /// set when the template is applied.
        /// </summary>
        public bool xIsBusy
        {
            get
            {
                return (bool)GetValue(IsBusyProperty);
            }
            set
            {
                SetValue(IsBusyProperty, value);
            }
        }
        /// <summary>
        /// Default false. The callback runs only when the value actually changes.
        /// </summary>
        public static readonly DependencyProperty IsBusyProperty = DependencyProperty.Register("xIsBusy", typeof(bool), typeof(xDataPager), new PropertyMetadata(BusyChanged));
        /// <summary>
        /// Notifies when the busy state changes
        /// </summary>
        /// <param name="sender">The pager</param>
        /// <param name="args">The new busy state</param>
        public static void BusyChanged(object sender, DependencyPropertyChangedEventArgs args)
        {
            // Before the template is applied there is no indicator to update; SetCallActions reads
            // the value later.
            xDataPager MyPager = sender as xDataPager;
            if (MyPager.MyBusyIndicator == null)
                return;
            if ((bool)args.NewValue == true)
                MyPager.MyBusyIndicator.Visibility = System.Windows.Visibility.Visible;
            else
                MyPager.MyBusyIndicator.Visibility = System.Windows.Visibility.Collapsed;
        }
        #endregion
      
        #region LinkedDataGrid functions
        #region Submit any changes to Domain service - if linked to Entity
        /// <summary>
        /// When use clicks out of a row
        /// ** using LinkedDataGrid.BeginEdit() will fire following code ** 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void LinkedDataGrid_RowEditEnded(object sender, DataGridRowEditEndedEventArgs e)
        {
            // Cancelled edits are ignored; only commits can lead to a submit.
            if (e.EditAction != DataGridEditAction.Commit)
                return;
            if (_mydomaincontext != null)
            {
                // Finds out if there are pending changes on the client that have not been submitted to the server. 
                if (_mydomaincontext.HasChanges)
                {
                    // When an ordinary row was edited, the blank row is removed so its untouched
                    // copy stays out of the change set. When the committed row is the add-new row
                    // itself, it stays and is submitted as a new entity.
                    if (e.Row.DataContext != addRowBoundItem)
                        RemoveBlankRow();                   
                    // The submit is asynchronous and OnSubmitCompleted reports any failure. The
                    // blank row is replaced below without waiting for the result.
                    _mydomaincontext.SubmitChanges(OnSubmitCompleted, null);
                    // ** if the loverow is the addrowbound item then re-initialise it as a new row -- as long as WE added it -- as part of the grid call not an end user one
                    if ((e.Row.DataContext == addRowBoundItem))
                        AddAdditionalNewRecord();
                    else
                        AddNewRecord();
                    return;
                }
                else
                {
                    // With no pending changes, a committed add-new row still gets a fresh blank
                    // row after it, opened for editing.
                    if (e.Row.DataContext == addRowBoundItem)
                        AddAdditionalNewRecord();
                }
            } 
        }
        /// <summary>
        /// Shows the server's error message and marks the error handled, so the failed operation
        /// does not raise an unhandled exception. A successful submit needs nothing here.
        /// </summary>
        private void OnSubmitCompleted(SubmitOperation so)
         {
             if (so.HasError)
             {
                 MessageBox.Show(string.Format("Data has not been saved back to the server: {0}", so.Error.Message));
                 so.MarkErrorAsHandled();
             }
         }
        #endregion
        #endregion
        #region Report On Filters and Groupby details from datagrid
        #region GetCellDetails or RightClick from header
        /// <summary>
        /// Handled also stops the event from bubbling to the pager's parents.
        /// </summary>
        private void MyDataPager_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            //     ************ Stop  right click pagegoto dialogbox ************
            e.Handled = true;
        }
        /// <summary>
        /// Picks the menu from what lies under the pointer: a row group header gives a clear-group
        /// item, a column header gives group items, and anything else goes to the cell filter menu.
        /// Every path marks the event handled, which also stops the default Silverlight right-click
        /// menu.
        /// </summary>
        private void dataGrid_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Grids bound in markup never went through SetDataLink, so their view is built from
            // ItemsSource on the first right click.
            if (MyView == null)
                if (!LinkToItemSource())
                {
                    e.Handled = true;
                    return;
                }
            // FindElementsInHostCoordinates expects root-visual coordinates, so the grid-relative
            // point is transformed first. The same point later positions the menu.
            GeneralTransform transform = LinkedDataGrid.TransformToVisual(Application.Current.RootVisual);
            Point positioninLinkedDataGrid = transform.Transform(e.GetPosition(LinkedDataGrid));
            
            var _elements = VisualTreeHelper.FindElementsInHostCoordinates(positioninLinkedDataGrid, LinkedDataGrid);
            if (_elements == null)
            {
                e.Handled = true;
                return;
            }
            ItemX = positioninLinkedDataGrid.X;
            ItemY = positioninLinkedDataGrid.Y;
            // Group header clicks take priority. ItemTitle becomes the group's property name, and
            // GroupByRemove then looks for a stored grouping whose header text equals that name.
            var MyColumn = _elements.FirstOrDefault(i => i is System.Windows.Controls.DataGridRowGroupHeader) as System.Windows.Controls.DataGridRowGroupHeader;
            if (MyColumn != null)
            {
                cMenu = new System.Windows.Controls.ContextMenu();
                ItemTitle = MyColumn.PropertyName;
                BuildContextMenu(string.Format("{0}: {1}", zClearGroupBy, ItemTitle), "GR", "GroupBy.png");
                DisplayConTextMenu();
                e.Handled = true;
                return;
            }
            // No column header under the pointer means a cell or empty area was clicked.
            // GetCellDetails receives the null header and does not use it.
            var MyColumnHeader = _elements.FirstOrDefault(i => i is System.Windows.Controls.Primitives.DataGridColumnHeader) as System.Windows.Controls.Primitives.DataGridColumnHeader;
            if (MyColumnHeader == null)
            {
                GetCellDetails(MyColumnHeader, _elements);
                e.Handled = true;
                return;
            }
            GetHeaderDetails(MyColumnHeader);
            e.Handled = true;
        }
        /// <summary>
        /// Builds the filter menu for the clicked cell. It reads the cell's value, finds which
        /// column owns the cell and resolves that column's property path, then adds group items,
        /// equal and exclude filters for the value, a free-text contains filter and clear items. It
        /// returns without a menu when filtering is off, the grid is empty, no cell was hit or no
        /// path is found.
        /// </summary>
        private void GetCellDetails(System.Windows.Controls.Primitives.DataGridColumnHeader MyColumnHeader, IEnumerable<UIElement> elements)
        {
            if (!_allowFilter)
                return;
            if (!SetEntityDataName())
                return;
            string ColumnNameStr = null;
            string ColumnComparedField = null;
            var MyCell = elements.FirstOrDefault(i => i is System.Windows.Controls.DataGridCell) as System.Windows.Controls.DataGridCell;
            if (MyCell == null)
                return;
            // Plain text columns show a TextBlock, whose text is both the value compared and the
            // caption text.
            var cellContent = MyCell.Content as TextBlock;
            if (cellContent != null)
            {
                ItemValue = cellContent.Text;
                DisplayValue = ItemValue;
            }
            else
            {
                // For other content, its string form decides the case. A ComboBox is matched by
                // its full type name; anything else keeps the text after the last colon, so
                // 'Label:Value' gives 'Value', and a string with no colon is kept whole because
                // LastIndexOf returns -1.
                string etype;
                if (MyCell.Content == null)
                    etype = "";
                else
                    etype = MyCell.Content.ToString();
                if (etype == "System.Windows.Controls.ComboBox")
                {
                    var cellComboContent = MyCell.Content as ComboBox;
                    // No selected item, no display member path or a null value leaves the value null.
                    object selected = cellComboContent.SelectedItem;
                    // DisplayValue is what the combo shows (the DisplayMemberPath property of the
                    // selected item, or the item itself). ItemValue is its SelectedValue, which is
                    // what the filter compares.
                    PropertyInfo pi2 = (selected == null || string.IsNullOrEmpty(cellComboContent.DisplayMemberPath)) ? null : selected.GetType().GetProperty(cellComboContent.DisplayMemberPath);
                    object shown = (pi2 == null) ? selected : pi2.GetValue(selected, null);
                    DisplayValue = (shown == null) ? null : shown.ToString();
                    ItemValue = (cellComboContent.SelectedValue == null) ? null : cellComboContent.SelectedValue.ToString();
                }
                else
                {
                  ItemValue = etype.Substring(etype.LastIndexOf(":") + 1);
                  DisplayValue = ItemValue;
                }
            }
            // Each column is asked for its content in the clicked row, and the DataGridCell
            // holding that content is found by walking up. The column whose cell is the clicked
            // cell is the one that was right-clicked.
            DataGridColumn myc = null;
            //   Get the row that was clicked
            DataGridRow x = elements.FirstOrDefault(i => i is System.Windows.Controls.DataGridRow) as System.Windows.Controls.DataGridRow;
            foreach (DataGridColumn column in LinkedDataGrid.Columns)
            {
                FrameworkElement cellContentElement = column.GetCellContent(x);
                FrameworkElement cellParent = this.GetParent(cellContentElement, typeof(DataGridCell));
                if (object.ReferenceEquals(cellParent, MyCell))
                {
                    myc = column;
                    break;
                }
            }
            // ** Work out what cell was right clicked -- column and rowindex -- then filter based on contents of that cell
            if (myc == null)
                return;
            // The header text becomes the caption, so the header must be non-null.
            ColumnNameStr = myc.Header.ToString();
            string ColBind = "";
            // Template columns use SortMemberPath as the field. Bound columns use their binding
            // path, but only when the binding's converter is the grid's DataGridValueConverter; a
            // binding with any other converter gives no menu.
            var colbind = myc as DataGridBoundColumn;
            if (colbind == null)
            {
                if (myc.SortMemberPath == null)
                    return;
                ColumnComparedField = myc.SortMemberPath;
            }
            else
            {
                ColBind = colbind.Binding.Converter.ToString();
                if (ColBind.Equals("System.Windows.Controls.DataGridValueConverter") )
                   ColumnComparedField = colbind.Binding.Path.Path;
                else
                    return;
            }
          
            if (ColumnComparedField == null)
                return;
            // Saved for MenuCalled_Click, which runs later when an item is clicked.
            ItemField = ColumnComparedField;
            ItemTitle = ColumnNameStr;
            cMenu = new System.Windows.Controls.ContextMenu();
            BuildGroupByMenu();
            BuildContextMenu("-", null,null);
            // A null, empty or whitespace value gets no equal or exclude items, but the contains
            // item is always offered.
            bool ValidItemValue = true;
            if (ItemValue == null) 
                ValidItemValue = false;
            else if (ItemValue.Trim() == "")
                ValidItemValue = false;
            if (ValidItemValue)
            {
                // Captions use ReducedItemValue so that long values are shortened; for a column
                // 'Status' holding 'Open' the English include caption reads "Filter 'Status' for:
                // Open".
                BuildContextMenu(string.Format("{0} '{1}' {2}: {3}", zFilter, ItemTitle, zfor, ReducedItemValue()), "F", "FilterInclude.png");
                BuildContextMenu(string.Format("{0} '{1}' {2}: {3}", zFilter, ItemTitle, zexclude, ReducedItemValue()), "F1", "FilterExclude.png");
            }
                BuildContextMenu("Contains:", "F2", "FilterBySelection.png");
            // A single filter on this column gets only the per-column clear, since clearing all
            // would do the same. One filter on another column, or two or more filters, also get
            // the clear-all item.
            bool FilterClearPresent = false;
            if (FieldHasFilters())
            {
                BuildContextMenu("-", null, null);
                BuildContextMenu(string.Format("{0}: {1}", zClearFiltersOn, ItemTitle), "F3", "FilterClear.png");
                FilterClearPresent = true;
            }
            if ((MyFilters.Count == 1) && (!FilterClearPresent))
            {
                BuildContextMenu("-", null, null);
                BuildContextMenu(zClearFilter , "F4", "FilterClear.png");
            }
            else if (MyFilters.Count >= 2)
            {
                BuildContextMenu("-", null, null);
                BuildContextMenu(zClearFilter , "F4", "FilterClear.png");
            }
            DisplayConTextMenu();
        }
        /// <summary>
        /// Header clicks only offer grouping. The column is found by comparing header text, so when
        /// two columns share a header text the first one is used. A bound column's path is taken
        /// without the converter check used for cells.
        /// </summary>
        private void GetHeaderDetails(System.Windows.Controls.Primitives.DataGridColumnHeader MyColumnHeader)
        {
            if (!_allowGroupby)
                return;
            string ColumnNameStr = null;
            string ColumnComparedField = null;
            // Find Header
            ColumnNameStr = MyColumnHeader.Content.ToString();
            foreach (DataGridColumn column in LinkedDataGrid.Columns)
            {
                if (column.Header != null)
                {
                    if (column.Header.ToString().Equals(ColumnNameStr))
                    {
                        // if it is -- what FieldName Is it
                        var colbind = column as DataGridBoundColumn;
                        if (colbind == null)
                        {
                            if (column.SortMemberPath == null)
                                return;
                            ColumnComparedField = column.SortMemberPath;
                        }
                        else
                           ColumnComparedField = colbind.Binding.Path.Path;
                        break;
                    }
                }
            }
            if (ColumnComparedField == null)
                return;
            ItemField = ColumnComparedField;
            ItemTitle = ColumnNameStr;
            cMenu = new System.Windows.Controls.ContextMenu();
            BuildGroupByMenu();
            DisplayConTextMenu();
        }
        /// <summary>
        /// Adds group items for ItemTitle. For example, grouped by A only, a right click on A gives
        /// just 'Clear Group by: A'. Grouped by A, a click on B gives 'Group by: B', a separator
        /// and 'Clear Group by: A'. Grouped by A and B, a click on A gives 'Clear Group by: A', a
        /// separator and the clear-all item.
        /// </summary>
        private void BuildGroupByMenu()
        {
            #region Check if column already on Groupby
            bool GroupbyColumnNotPresent = true;
            foreach (var item in MyGroupby)
            {
                // Grouped columns are matched by header text, not by property path.
                if (item.GroupFieldDesc.Equals(ItemTitle))
                {
                    BuildContextMenu(string.Format("{0}: {1}", zClearGroupBy, ItemTitle), "GR", "GroupByClear.png");
                    if (MyGroupby.Count == 1)
                        return;
                    GroupbyColumnNotPresent = false;
                    break;
                }
            }
            #endregion
            if (GroupbyColumnNotPresent)
                BuildContextMenu(string.Format("{0}: {1}", zGroupBy, ItemTitle), "G", "GroupBy.png");
            if (MyGroupby.Count == 0)
                return;
            if ((MyGroupby.Count == 1) && GroupbyColumnNotPresent)
            {
                BuildContextMenu("-", null, null);
                BuildContextMenu(string.Format("{0}: {1}", zClearGroupBy, MyGroupby[0].GroupFieldDesc), "GR", "GroupByClear.png");
            }
            else
            {
                BuildContextMenu("-", null, null);
                BuildContextMenu(zClearAllGroupBy, "GA", "GroupByClear.png");
            }
        }
        // Helper to search up the VisualTree
        private System.Windows.FrameworkElement GetParent(FrameworkElement child, Type type)
        {
            //Get the parent
            DependencyObject parent = child.Parent;
            // Check if the parent matches the type we're looking for
            if (null != parent)
            {
                if (parent.GetType() == type)
                {
                    return parent as FrameworkElement;
                }
                else
                {
                    // use recursion to proceed with next level
                    return GetParent(parent as FrameworkElement, type);
                }
            }
            return null;
        }
        #endregion
        #region Call function to Group / Filter Datagrid
        // menu handlers
        private void MenuCalled_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Controls.MenuItem MyItem = sender as System.Windows.Controls.MenuItem;
            switch (MyItem.Tag.ToString())
            {
                case "G":   // Apply Groupby
                    ApplyGroupby();
                    break;
                case "GR":
                    GroupByRemove();
                    break;
                 case "GA":
                    GroupByClearAll();
                    break;
                case "F":  // Filter Equal
                    FilterDataColumn(FilterType.Equal, null);
                    break;
                case "F1":  // Filter notEqual
                    FilterDataColumn(FilterType.NotEqual, null);
                    break;
                case "F2":  // Filter contains
                    // The contains item's header is the StackPanel from BuildContextMenu, whose
                    // second child is the text box; the typed text is read at click time.
                    var stackpanel = MyItem.Header as System.Windows.Controls.StackPanel;
                    var ControlTextBox = stackpanel.Children[1] as System.Windows.Controls.TextBox;
                    string containstr = ControlTextBox.Text;
                    if (containstr != null)
                        FilterDataColumn(FilterType.Contains, containstr);
                    break;
                case "F3":  // Filter column Clear
                    FilterRemoveColumn();
                    break;
                case "F4":  // Filter Clear any filters
                    ClearAllFilter();
                    break;
            }
            // Drops the menu; a new one is built on the next right click.
            cMenu = null;
        }
        /// <summary>
        /// True when any active filter targets ItemField, the column of the current menu.
        /// </summary>
        bool FieldHasFilters()
        {
            if (MyFilters.Count == 0)
                return false;
            for (int i = 0; i < MyFilters.Count; i++)
            {
                if (MyFilters[i].FieldStr == ItemField)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Removes the view filter directly, without going through ApplyFilters, and restarts the
        /// numbering.
        /// </summary>
        private void ClearAllFilter()
        {
            MyView.Filter = null;
            FilterCount = 0;
            MyFilters.Clear();
        }
        /// <summary>
        /// Collects the sequence numbers of this column's filters first, then removes each entry by
        /// number, so the list is not changed while it is being scanned. The inner loop breaks
        /// straight after Remove for the same reason. The remaining filters are then applied again.
        /// </summary>
        private void FilterRemoveColumn()
        {
            #region do nothing
            if (MyFilters.Count == 0)
                return;
            #endregion
            #region find all items then delete them
            List<int> MyCurFilter = new List<int>();
            for (int i = 0; i < MyFilters.Count; i++)
            {
                if (MyFilters[i].FieldStr == ItemField)
                    MyCurFilter.Add(MyFilters[i].FilterCount);
            }
            if (MyCurFilter.Count == 0)
                return;
            foreach (var item in MyCurFilter)
            {
                foreach (FilterDetails fil in MyFilters)
                {
                    if (fil.FilterCount == item)
                    {
                        MyFilters.Remove(fil);
                        break;
                    }
                }
            }
            #endregion
            ApplyFilters();
        }
        /// <summary>
        /// Rebuilds MyView.Filter from MyFilters. With none, the filter is cleared and numbering
        /// resets; one filter is used as is; more are folded left with the And extension, so three
        /// filters give ((f1 And f2) And f3).
        /// </summary>
        private void ApplyFilters()
        {
            if (MyFilters.Count == 0)
            {
                MyView.Filter = null;
                FilterCount = 0;
            }
            else if (MyFilters.Count == 1)
            {
                MyView.Filter = MyFilters[0].MyPredicate;
            }
            else
            {
                var filters = MyFilters[0].MyPredicate;
                for (int i = 1; i < MyFilters.Count; i++)
                {
                    filters = filters.And(MyFilters[i].MyPredicate);
                }
                MyView.Filter = filters;
            }
        }
        /// <summary>
        /// Builds and registers one filter on ItemField. EntityDataName and ItemField must name a
        /// real property, or the expression calls throw. ItemTitle is rewritten into a caption such
        /// as 'Status = Open', 'Status &lt;&gt; Open' or 'Status .. pen', which changes the shared
        /// ItemTitle.
        /// </summary>
        private void FilterDataColumn(FilterType MyType, string ContainStr)
        {
            #region Set Details needed to site bound column -- based on ItemField
            _boundColumnPropertyAccessor = null;
            // I create an input parameter for the function 
            ParameterExpression accessorParam = Expression.Parameter(typeof(object), "x");
            // In lambda parameters are implicitly convertible 
            // so if you convert x to Customer, 
            // Link will dynamically returns the function to access the properties of the Customer. 
            Expression expr = Expression.Convert(accessorParam, this.EntityDataName);
            // Last we complete the Linq expression specifying the Property we want to access 
            expr = Expression.Property(expr, this.EntityDataName, this.ItemField);
            // Boxing the property value lets one Func<object, object> type serve any property
            // type.
            Expression objectMemberExpression = Expression.Convert(expr, typeof(object));
            this._boundColumnPropertyAccessor = Expression.Lambda<Func<object, object>>(objectMemberExpression, accessorParam).Compile();
            #endregion
            // Shortened display text used only in the caption; equal and exclude filters compare
            // against the full ItemValue.
            string TempVal = ReducedItemValue();
            switch (MyType)
            {
                case FilterType.Equal:
                    ItemTitle = string.Format("{0} = {1}", ItemTitle, TempVal);
                    break;
                case FilterType.NotEqual:
                    ItemTitle = string.Format("{0} <> {1}", ItemTitle, TempVal);
                    break;
                case FilterType.Contains:
                    ItemTitle = string.Format("{0} .. {1}", ItemTitle, ContainStr);
                    break;
            }
            /////////////// NEW FILTER
            ParameterExpression objParam = Expression.Parameter(typeof(object), "x");
            // TypeAs yields null for an item of another type, and reading a property of that null
            // throws when the predicate runs, so every item in the view must be of EntityDataName.
            UnaryExpression myobject = Expression.TypeAs(objParam, EntityDataName);
            MemberExpression prop1 = Expression.Property(myobject, ItemField);
            Predicate<object> con = null;
            switch (MyType)
            {
                case FilterType.Equal:
                    con = EqualsFilter(prop1, ItemValue, objParam);
                    break;
                case FilterType.NotEqual:
                    con = notEqualsFilter(prop1, ItemValue, objParam);
                    break;
                case FilterType.Contains:
                    con = ContainsFilter(prop1, ContainStr, objParam);
                    break;
                default:
                    return;
            }
            // Incremented before use, so the first filter after a reset is numbered 1.
            FilterCount++;
            FilterDetails MyFilterItem = new FilterDetails();
            MyFilterItem.FilterCount = FilterCount;
            MyFilterItem.MyPredicate = con;
            MyFilterItem.FieldStr = ItemField;
            MyFilters.Add(MyFilterItem);
            /////////////// FILETR METHOD
            ApplyFilters();
        }
        /// <summary>
        /// Caption text for the clicked value: 'null' when there is none; otherwise values over 12
        /// characters are cut to their first 9 plus '...', giving 12. For example, 'Configurations'
        /// (14) becomes 'Configura...', while a 12-character value is kept whole.
        /// </summary>
        private string ReducedItemValue()
        {
            if (DisplayValue == null)
                return "null";
            string TempVal = DisplayValue;
            if (TempVal.Length > 12)
                TempVal = string.Format("{0}...", TempVal.Substring(0, 9));
            return TempVal;
        }
        #region Filter Predicates based on String or Int or TempEnum Types -- I USE STRING EVEN IF IT IS A DIFF DATA TYPE
        #region Filter CONTAINS predicate -- casting it to a string
        /// <summary>
        /// Both sides go through Convert.ToString and are lower-cased, so matching ignores case and
        /// works on any property type through its string form. For example, 'Abc' contains both 'b'
        /// and 'B'. The compiled lambda is wrapped as a Predicate&lt;object&gt; for
        /// PagedCollectionView.Filter.
        /// </summary>
        public static Predicate<object> ContainsFilter(MemberExpression prop, string filterValue, ParameterExpression objParam)
        {
            ConstantExpression filterValueExpr = Expression.Constant(filterValue);
            MethodCallExpression co = Expression.Call(
                ToLower(ToString(prop)), "Contains", null, ToLower(ToString(filterValueExpr)));
            Expression<Func<object, bool>> filterExpr = Expression.Lambda<Func<object, bool>>(co, objParam);
            Predicate<object> predicate = new Predicate<object>(filterExpr.Compile().Invoke);
            return predicate;
        }
        /// <summary>
        /// Compares lower-cased string forms, so a numeric 5 matches the text '5' and 'ABC' matches
        /// 'abc'.
        /// </summary>
        public static Predicate<object> EqualsFilter(MemberExpression prop, string filterValue, ParameterExpression objParam)
        {
            BinaryExpression co = Expression.Equal(
                 ToLower(ToString(prop)),
                 ToLower(ToString(Expression.Constant(filterValue))));
            Expression<Func<object, bool>> filterExpr = Expression.Lambda<Func<object, bool>>(co, objParam);
            Predicate<object> predicate = new Predicate<object>(filterExpr.Compile().Invoke);
            return predicate;
        }
        /// <summary>
        /// The exact complement of EqualsFilter, on the same lower-cased string forms.
        /// </summary>
        public static Predicate<object> notEqualsFilter(MemberExpression prop, string filterValue, ParameterExpression objParam)
        {
            BinaryExpression co = Expression.NotEqual(
                  ToLower(ToString(prop)),
                    ToLower(ToString(Expression.Constant(filterValue))));
            Expression<Func<object, bool>> filterExpr = Expression.Lambda<Func<object, bool>>(co, objParam);
            Predicate<object> predicate = new Predicate<object>(filterExpr.Compile().Invoke);
            return predicate;
        }
        #endregion
        #region Helper Expression Methods
        //..............  Convert Expression To string; a null value gives ""
        public static MethodCallExpression ToString(Expression prop)
        {
            return Expression.Call(typeof(Convert).GetMethod("ToString", new Type[] { typeof(object) }), Expression.Convert(prop, typeof(object)));
        }
        // .............. Convert Expression (in string from) to lower
        public static MethodCallExpression ToLower(MethodCallExpression stringProp)
        {
            return Expression.Call(stringProp, typeof(string).GetMethod("ToLower", Type.EmptyTypes));
        }
        #endregion
        #endregion
        #endregion
        #region Groupby refresh and clear
        /// <summary>
        /// Does nothing when the view already groups by ItemField. Otherwise it appends a grouping,
        /// which nests under any existing ones, and records it with the header text. Every group
        /// description is expected to be a PropertyGroupDescription.
        /// </summary>
        private void ApplyGroupby()
        {
            foreach (var item in MyView.GroupDescriptions)
            {
                PropertyGroupDescription MyPGroup = (PropertyGroupDescription)item;
                if (MyPGroup.PropertyName.Equals(ItemField))
                    return;
            }
            PropertyGroupDescription MyGP = new PropertyGroupDescription(ItemField);
            MyView.GroupDescriptions.Add(MyGP);
            GroupDetails MyGrpItem = new GroupDetails()
            {
                GroupFieldName = ItemField,
                GroupFieldDesc = ItemTitle
            };
            MyGroupby.Add(MyGrpItem);
        }
        /// <summary>
        /// Finds the recorded grouping by header text, removes the matching description from the
        /// view by property path, then removes the record. Returning straight after Remove stops
        /// the loop over MyGroupby from going on over a changed list.
        /// </summary>
        private void GroupByRemove()
        {
            foreach (var item in MyGroupby)
            {
                if (item.GroupFieldDesc.Equals(ItemTitle))
                {
                    foreach (var gb in MyView.GroupDescriptions)
                    {
                        PropertyGroupDescription MyPGroup = (PropertyGroupDescription)gb;
                        if (MyPGroup.PropertyName.Equals(item.GroupFieldName))
                        {
                            MyView.GroupDescriptions.Remove(gb);
                            break;
                        }
                    }
                    MyGroupby.Remove(item);
                    return;
                }
            }
        }
        /// <summary>
        /// Clears the record list and the view's groupings together so that the two stay in step.
        /// </summary>
        private void GroupByClearAll()
        {
            MyGroupby.Clear();
              MyView.GroupDescriptions.Clear();
        }
        #endregion
        #region Branding Context menu for On Item or Field
        /// <summary>
        /// Adds one item to cMenu, which must already exist. The text '-' gives a separator with no
        /// tag or handler, and 'Contains:' gives an item whose header holds a label and a text box;
        /// any other text becomes the header. The icon is loaded by file name from the control
        /// assembly's Icons folder, and the tag is what MenuCalled_Click switches on.
        /// </summary>
        private void BuildContextMenu(string ItemText, string TagStr, string IconName)
        {
            if (ItemText.Equals("-"))
            {
                System.Windows.Controls.Separator MySep = new System.Windows.Controls.Separator();
                cMenu.Items.Add(MySep);
                return;
            }
            MenuItem item1 = new MenuItem();
            // Matched on this fixed text, not on the localised caption, so callers pass
            // 'Contains:' in every language.
            if (ItemText.Equals("Contains:"))
            {
                var MyStackPanel = new System.Windows.Controls.StackPanel();
                MyStackPanel.Orientation = System.Windows.Controls.Orientation.Horizontal;
                var tbs = new System.Windows.Controls.TextBlock();
                tbs.Text = zContains;
                MyStackPanel.Children.Add(tbs);
                var tbx = new System.Windows.Controls.TextBox();
                // MenuCalled_Click finds this box by its position among the panel's children, not
                // by this name.
                tbx.Name = "EnteredText";
                tbx.Height = 18;
                tbx.FontSize = 9;
                tbx.MinWidth = 80;
                MyStackPanel.Children.Add(tbx);
                item1.Header = MyStackPanel;
            }
            else
            {
                item1.Header = ItemText;
            }
            System.Windows.Controls.Image img = new System.Windows.Controls.Image();
            img.Source = new BitmapImage(new Uri(string.Format("/MyDataPager;component/Icons/{0}", IconName), UriKind.Relative));
            item1.Icon = img;
            item1.Click += new RoutedEventHandler(MenuCalled_Click);
            item1.Tag = TagStr;
            cMenu.Items.Add(item1);
        }
        private void DisplayConTextMenu()
        {
            cMenu.IsOpen = true;
            cMenu.HorizontalOffset = ItemX;
            cMenu.VerticalOffset = ItemY;
        }
        #endregion
        #endregion

        #region Animate Tools on Datagrids
        /// <summary>
        /// String form of the enclosing UserControl, or of an element in the application's
        /// namespace, found by SetupGridTools. It prefixes the setting keys for page size, pager
        /// display, grid lines, row colour and alternating rows.
        /// </summary>
        private string _usercontrolname;
        public string UserControlName
        {
            get
            {
                return _usercontrolname;
            }
            set
            {
                _usercontrolname = value;
            }
        }
        /// <summary>
        /// String form of the topmost visual ancestor. It prefixes the language key, so one
        /// language choice covers every pager under the same root.
        /// </summary>
        private string _toplname;
        public string ToplName
        {
            get
            {
                return _toplname;
            }
            set
            {
                _toplname = value;
            }
        }
        /// <summary>
        /// Returns the stored string for a key, or null when the key is missing or when running in
        /// the designer. It fetches the application store on first use, because localStorage is
        /// still null during template setup. The cast requires every value stored under these keys
        /// to be a string.
        /// </summary>
        private string GetSettings(string key)
        {
            if (localStorage == null)
            {
                if (System.ComponentModel.DesignerProperties.IsInDesignTool)
                    return null;
                localStorage = IsolatedStorageSettings.ApplicationSettings;
            }
            if (localStorage.Contains(key))
                return (string)localStorage[key];
            return null;
        }
        /// <summary>
        /// Adds the key or overwrites it. By the time a user changes a combo, OnApplyTemplate has
        /// assigned the store, so only the designer case leaves it null and skips the write.
        /// </summary>
        private void SavelocalStorage(string key, string Myvalue)
        {
           if ( localStorage != null)
            {
                // remember user preferences - id user xhanged the colours for his specfiv Usercontrol
                if (localStorage.Contains(key))
                    localStorage[key] = Myvalue;
                else
                    localStorage.Add(key, Myvalue);
            }
        }
        /// <summary>
        /// Derives the two key prefixes by walking up the visual tree. The first walk stops at the
        /// nearest UserControl, or at an element whose string form starts with the application's
        /// namespace prefix; the second goes on to the topmost ancestor. For an application type
        /// 'Shop.App' the prefix is 'Shop.', so an element whose string form is 'Shop.Views.Orders'
        /// ends the first walk.
        /// </summary>
        private void SetupGridTools()
        {
            string appid = Application.Current.ToString();
          appid = appid.Substring(0, appid.IndexOf(".")+1);
            var td = VisualTreeHelper.GetParent(this) as UIElement;
            do
            {
                td = VisualTreeHelper.GetParent(td) as UIElement;
                if (td is System.Windows.Controls.UserControl)
                {
                    break;
                }
                if (td.ToString().StartsWith(appid))
                {
                    break;
                }
            } while (td != null);
            // Keys are built from this string, so any controls that produce the same string form
            // share their saved settings.
            UserControlName = td.ToString();
            string Tmptopl = td.ToString();
            do
            {
                td = VisualTreeHelper.GetParent(td) as UIElement;
                if (td != null)
                    Tmptopl = td.ToString();
            } while (td != null);
            ToplName = Tmptopl;
            // The restore runs last, once both prefixes are known.
            retreiveToolSetting();
        }
        /// <summary>
        /// Applies each saved setting and selects the matching combo item, with DoingToolsSetup
        /// raised so that these selections are not handled as user edits. When nothing is stored,
        /// each section keeps the current state: the language comes from xLocalisation, and the
        /// others from the grid or pager.
        /// </summary>
        private void retreiveToolSetting()
        {
            DoingToolsSetup = true;
            #region Localsied
            // Language is keyed by ToplName, the other settings by UserControlName.
            string Mysetting = GetSettings(string.Format("{0}_Localised", ToplName));
            if (Mysetting == null)
            {
                // Enum members map to the tags '1' to '4'; the '1' preset covers any value outside
                // the four cases.
                Mysetting = "1";
                switch (mylocalisedValue)
                {
                    case LocalisedItems.English_UK:
                        Mysetting = "1";
                        break;
                    case LocalisedItems.English_USA:
                        Mysetting = "2";
                        break;
                    case LocalisedItems.French:
                        Mysetting = "3";
                        break;
                    case LocalisedItems.German:
                        Mysetting = "4";
                        break;
                }
            }
            // Captions are relabelled before selecting, so the combo items already show the chosen
            // language.
            UpdateLocalised(Mysetting);
            SetComboboxSelectedItem(Localised, Mysetting);
            #endregion
            #region Alternating Row
            string TheSetting = GetSettings(string.Format("{0}_AlternatingRow", UserControlName));
            // bool.Parse accepts only 'True' or 'False' (in any case); the stored values come from
            // combo tags saved by ComboAlternateRow_SelectionChanged.
            if (TheSetting != null)
                _altRowColour = bool.Parse(TheSetting);
            // Applied even when nothing is stored, so the property's default value takes effect.
            SetAlternatingRow();
            SetComboboxSelectedItem(ComboAlternateRow, _altRowColour.ToString());
            #endregion
            #region Pagesize
            string TheSettingPS = GetSettings(string.Format("{0}_PageSize", UserControlName));
            int valPageSize;
            if (TheSettingPS != null)
            {
                // A stored size that does not parse is ignored, and the current page size stays.
                try
                {
                    valPageSize = int.Parse(TheSettingPS);
                    if (MyView.PageSize != valPageSize)
                        MyView.PageSize = valPageSize;
                }
                catch (Exception)
                {
                }
            }
            try
            {
                // Selects the item whose tag equals the current size; with no matching tag,
                // nothing is selected. The catch also covers a null MyView.
                SetComboboxSelectedItem(ComboPageSize, MyView.PageSize.ToString());
            }
            catch (Exception)
            {
            }
            #endregion
            #region PagerDisplay
            string TheSettingPD = GetSettings(string.Format("{0}_PagerDisplay", UserControlName));
            if (TheSettingPD != null)
                UpdatePagerDisplay(TheSettingPD);
            // Selects by the enum's name, which matches the tags UpdatePagerDisplay accepts; the
            // grid lines section does the same with its own enum.
            SetComboboxSelectedItem(ComboPagerDisplay, this.MyDataPager.DisplayMode.ToString());
            #endregion
            #region GridLines
            string TheSettingGL = GetSettings(string.Format("{0}_GridLines", UserControlName));
            if (TheSettingGL != null)
                UpdateGridLines(TheSettingGL);
            SetComboboxSelectedItem(ComboGridLines, LinkedDataGrid.GridLinesVisibility.ToString());
            #endregion
            #region RowColour
            string TheSettingRC = GetSettings(string.Format("{0}_RowColour", UserControlName));
            if (TheSettingRC != null)
            {
                // Stored as 'background:text' and split at the first colon, so 'A:B' gives
                // background 'A' and text 'B'. A value stored as 'A:' leaves the text empty, which
                // UpdateRowColour replaces with its default.
                int sepstr = TheSettingRC.IndexOf(":");
                string textValue = TheSettingRC.Substring(0, sepstr);
                string bkValue = TheSettingRC.Substring(sepstr + 1);
                UpdateRowColour(textValue, bkValue);
            }
            // The colour list is filled after any saved colour is applied, so the matching item
            // can be selected from the grid's current row background. RowBackground must be a
            // SolidColorBrush here.
            AddList();
            SolidColorBrush cc = (SolidColorBrush)LinkedDataGrid.RowBackground;
            string valhexc = cc.Color.ToString();
            foreach (StackPanel colorPanel in ComboBoxColor.Items)
            {
                // Items are matched by the colour's string form, so stored codes must use the same
                // format that Color.ToString produces.
                if (colorPanel.Tag.Equals(valhexc))
                {
                    ComboBoxColor.SelectedItem = colorPanel;
                    break;
                }
            }
            #endregion
            DoingToolsSetup = false;
        }
        /// <summary>
        /// Saves the selected item's tag and applies it as the page size; the tags must be integer
        /// text such as '20'.
        /// </summary>
        private void ComboPageSize_SelectionChanged(object sender, SelectionChangedEventArgs e)
            {
            if (DoingToolsSetup)
                return;
            ComboBoxItem MyPSitem = ComboPageSize.SelectedItem as ComboBoxItem;
            // remember user preferences - id user xhanged the pagrsie for his specfiv Usercontrol
            SavelocalStorage(string.Format("{0}_PageSize", UserControlName), MyPSitem.Tag.ToString());
            int valPageSize = int.Parse(MyPSitem.Tag.ToString());
            if (MyView.PageSize != valPageSize)
                MyView.PageSize = valPageSize;
        }
        private void ComboPagerDisplay_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (DoingToolsSetup)
                return;
            ComboBoxItem MyPDitem = ComboPagerDisplay.SelectedItem as ComboBoxItem;
            UpdatePagerDisplay(MyPDitem.Tag.ToString());
            SavelocalStorage(string.Format("{0}_PagerDisplay",UserControlName), MyPDitem.Tag.ToString());
        }

        /// <summary>
        /// Maps a tag to a PagerDisplayMode; an unknown string falls back to FirstLastNumeric. The
        /// pager is assigned only when the mode differs.
        /// </summary>
        private void UpdatePagerDisplay(string gl)
        {
            PagerDisplayMode Mypager = PagerDisplayMode.FirstLastNumeric;
            switch (gl)
            {
                case "FirstLastNumeric":
                    Mypager = PagerDisplayMode.FirstLastNumeric;
                    break;
                case "FirstLastPreviousNext":
                    Mypager = PagerDisplayMode.FirstLastPreviousNext;
                    break;
                case "FirstLastPreviousNextNumeric":
                    Mypager = PagerDisplayMode.FirstLastPreviousNextNumeric;
                    break;
                case "Numeric":
                    Mypager = PagerDisplayMode.Numeric;
                    break;
                case "PreviousNext":
                    Mypager = PagerDisplayMode.PreviousNext;
                    break;
                case "PreviousNextNumeric":
                    Mypager = PagerDisplayMode.PreviousNextNumeric;
                    break;
            }
            if (this.MyDataPager.DisplayMode != Mypager)
                this.MyDataPager.DisplayMode = Mypager;
        }
        private void ComboGridLines_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (DoingToolsSetup)
                return;
            ComboBoxItem MyGLitem = ComboGridLines.SelectedItem as ComboBoxItem;
            UpdateGridLines(MyGLitem.Tag.ToString());
            SavelocalStorage(string.Format("{0}_GridLines", UserControlName), MyGLitem.Tag.ToString());
        }
        #region Update GridLines
        /// <summary>
        /// Maps a tag to a grid-line setting; unknown strings fall back to None.
        /// </summary>
        private void UpdateGridLines(string gl)
        {
            DataGridGridLinesVisibility Mygl = DataGridGridLinesVisibility.None;
            switch (gl)
            {
                case "All":
                    Mygl = System.Windows.Controls.DataGridGridLinesVisibility.All;
                    break;
                case "None":
                    Mygl = System.Windows.Controls.DataGridGridLinesVisibility.None;
                    break;
                case "Horizontal":
                    Mygl = System.Windows.Controls.DataGridGridLinesVisibility.Horizontal;
                    break;
                case "Vertical":
                    Mygl = System.Windows.Controls.DataGridGridLinesVisibility.Vertical;
                    break;
            }            
            if (LinkedDataGrid.GridLinesVisibility != Mygl)
                LinkedDataGrid.GridLinesVisibility = Mygl;
        }
        #endregion
        /// <summary>
        /// Applies and saves only when the choice differs from the current flag, so picking the
        /// same option again writes nothing.
        /// </summary>
        private void ComboAlternateRow_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (DoingToolsSetup)
                return;
            ComboBoxItem MyARitem = ComboAlternateRow.SelectedItem as ComboBoxItem;
            bool MyARvalue = bool.Parse(MyARitem.Tag.ToString());
            if (MyARvalue != _altRowColour)
            {
                _altRowColour = MyARvalue;
                SetAlternatingRow();
                SavelocalStorage(string.Format("{0}_AlternatingRow", UserControlName), MyARitem.Tag.ToString());
            }
        }
        /// <summary>
        /// When the flag is set, alternating rows get a transparent brush so they differ from rows
        /// painted with RowBackground; otherwise they copy RowBackground so all rows look alike.
        /// Called again after each row colour change to keep the two in step.
        /// </summary>
        private void SetAlternatingRow()
        {
            if (LinkedDataGrid == null)
                return;
            if (_altRowColour)
                LinkedDataGrid.AlternatingRowBackground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Transparent);
            else
                LinkedDataGrid.AlternatingRowBackground = LinkedDataGrid.RowBackground;
        }
        /// <summary>
        /// Each item is a StackPanel tagged with the background code, whose first child TextBlock
        /// is tagged with the text colour, as built by AddList. Both are saved as
        /// 'background:text', the format retreiveToolSetting splits.
        /// </summary>
        private void ComboBoxColor_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (DoingToolsSetup)
                return;
            StackPanel MyColoritem = ComboBoxColor.SelectedItem as StackPanel;
            TextBlock MyTextitem = (TextBlock)MyColoritem.Children[0];
            string valTag = "";
            if (MyTextitem.Tag != null)
                valTag = MyTextitem.Tag.ToString();
            UpdateRowColour(MyColoritem.Tag.ToString(),valTag);
            SavelocalStorage(string.Format("{0}_RowColour", UserControlName), string.Format("{0}:{1}", MyColoritem.Tag.ToString(), valTag));
        }
        /// <summary>
        /// Applies the background and text colours, using a fixed default text colour when none is
        /// given, then refreshes alternating rows so that they follow the new background.
        /// </summary>
        private void UpdateRowColour(string RowColour, string textColour)
        {
                 System.Windows.Media.Color MyColour = new HexColor(RowColour);
                if (LinkedDataGrid.RowBackground != new System.Windows.Media.SolidColorBrush(MyColour))
                LinkedDataGrid.RowBackground = new System.Windows.Media.SolidColorBrush(MyColour);
             if (textColour == "")
                textColour = "#FF000000";
            System.Windows.Media.Color MyTextColour = new HexColor(textColour);
                if (LinkedDataGrid.Foreground != new System.Windows.Media.SolidColorBrush(MyTextColour))
                                LinkedDataGrid.Foreground = new System.Windows.Media.SolidColorBrush(MyTextColour);            
        
            SetAlternatingRow();
        }
        /// <summary>
        /// The DomainUpDown items are TextBlocks tagged with option keys, and the tag decides which
        /// single combo is shown.
        /// </summary>
        private void GridToolsOptions_ValueChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            System.Windows.Controls.TextBlock item = (System.Windows.Controls.TextBlock)e.NewValue;
            if (item == null)
                return;
            SetGridToolsOptions(item.Tag.ToString());
        }
        /// <summary>
        /// Hides all five setting combos, then shows the one for the key; an unknown key leaves
        /// them all hidden. The language combo is not affected.
        /// </summary>
        private void SetGridToolsOptions(string val)
        {
            ComboBoxColor.Visibility = System.Windows.Visibility.Collapsed;
            ComboAlternateRow.Visibility = System.Windows.Visibility.Collapsed;
            ComboGridLines.Visibility = System.Windows.Visibility.Collapsed;
            ComboPagerDisplay.Visibility = System.Windows.Visibility.Collapsed;
            ComboPageSize.Visibility = System.Windows.Visibility.Collapsed;
            switch (val)
            {
                case "Rowcolour":
                    ComboBoxColor.Visibility = System.Windows.Visibility.Visible;
                    break;
                case "Alternate":
                    ComboAlternateRow.Visibility = System.Windows.Visibility.Visible;
                    break;
                case "Showgridlines":
                    ComboGridLines.Visibility = System.Windows.Visibility.Visible;
                    break;
                case "PageDisplayformat":
                    ComboPagerDisplay.Visibility = System.Windows.Visibility.Visible;
                    break;
                case "Pagesize":
                    ComboPageSize.Visibility = System.Windows.Visibility.Visible;
                    break;
            }
        }
        /// <summary>
        /// Selects the first item whose tag text equals the given string, and leaves the selection
        /// as it was when none matches. Every item must be a ComboBoxItem with a non-null Tag.
        /// </summary>
        private void SetComboboxSelectedItem(ComboBox MyCombo, string ItemTag)
        {
            foreach (ComboBoxItem GLitem in MyCombo.Items)
            {
                if (GLitem.Tag.ToString().Equals(ItemTag))
                {
                    MyCombo.SelectedItem = GLitem;
                    break;
                }
            }
        }
        #region Add List of Colors
        /// <summary>
        /// Builds one combo entry per colour: a StackPanel painted and tagged with the background
        /// code, holding a fixed-width TextBlock with the colour name. The TextBlock is tagged with
        /// the text colour and painted with it when one is given.
        /// </summary>
        private void AddList()
        {
            AllMyColorsList colorlist = new AllMyColorsList();
            foreach (var color in colorlist)
            {
                System.Windows.Controls.TextBlock myt = new TextBlock();
                myt.Text = color.MyColorName;
                if (color.MyTextColor != null)
                {
                    HexColor ttextcolor = new HexColor(color.MyTextColor);
                    myt.Foreground = new System.Windows.Media.SolidColorBrush(ttextcolor);
                }
                myt.Width = 120;
                myt.Margin = new Thickness(5, 0, 0, 0);
                myt.Text = color.MyColorName;
                myt.Tag = color.MyTextColor;
                StackPanel mys = new StackPanel();
                mys.Orientation = System.Windows.Controls.Orientation.Horizontal;
                HexColor tcolor = new HexColor(color.MyColorCode);
                mys.Background = new System.Windows.Media.SolidColorBrush(tcolor);
                mys.Children.Add(myt);
                mys.Tag = color.MyColorCode;
                ComboBoxColor.Items.Add(mys);
            }
        }
        #endregion
        #endregion
        #region Expand Collapse Options for Divs
        private void ToggleTools_Unchecked(object sender, RoutedEventArgs e)
        {
            // CollapseTools State (Unchecked)
            VisualStateManager.GoToState(this, "CollapseTools", true);
        }

        /// <summary>
        /// Besides expanding, reselects the page size item so the combo reflects the view's current
        /// size; the catch covers a null view.
        /// </summary>
        private void ToggleTools_Checked(object sender, RoutedEventArgs e)
        {
            // ExpandTools State (checked)
            VisualStateManager.GoToState(this, "ExpandTools", true);
            try
            {
                SetComboboxSelectedItem(ComboPageSize, MyView.PageSize.ToString());
            }
            catch (Exception)
            {
            }
        }
        #endregion

        /// <summary>
        /// Relabels every caption and saves the language under ToplName, so the choice applies to
        /// all pagers under the same root.
        /// </summary>
        private void Localised_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (DoingToolsSetup)
                return;
            ComboBoxItem MyLocalitem = Localised.SelectedItem as ComboBoxItem;
            UpdateLocalised(MyLocalitem.Tag.ToString());
            // remember user preferences - id user xhanged the Language
            SavelocalStorage(string.Format("{0}_Localised", ToplName), MyLocalitem.Tag.ToString());
        }
        /// <summary>
        /// Tags '1' to '4' pick a caption set; any other string changes nothing.
        /// </summary>
        private void UpdateLocalised(string p)
        {
            switch (p)
            {
                case "1":
                    Localised1();
                    break;
                case "2":
                    Localised2();
                    break;
                case "3":
                    Localised3();
                    break;
                case "4":
                    Localised4();
                    break;
            }
        }
        /// <summary>
        /// Each caption set rewrites the menu fragments, the tools button label, the option names
        /// and the combo captions. Items are matched by tag, so the tags, and with them the stored
        /// settings, do not depend on the language.
        /// </summary>
        private void Localised1()
        {
            zContains = "Filter contains: ";
            zFilter = "Filter";
            zfor = "for";
            zexclude = "exclude";
            zClearFiltersOn = "Clear filters on";
            zGroupBy = "Group by";
            zClearGroupBy = "Clear Group by";
            zClearFilter = "Clear all filters";
            zClearAllGroupBy = "Clear all Group by";
            UpdateToggleToolsLabel(" Tools ");
            UpdateGridToolsOptions("Download size", "Pagesize");
            UpdateGridToolsOptions("Row colour", "Rowcolour");
            UpdateGridToolsOptions("Alternate row", "Alternate");
            UpdateGridToolsOptions("Grid lines", "Showgridlines");
            UpdateGridToolsOptions("Download format", "PageDisplayformat");
            UpdateCombo(ComboAlternateRow, "different colour", "True");
            UpdateCombo(ComboAlternateRow, "same colour", "False");
            UpdateCombo(ComboGridLines, "All", "All");
            UpdateCombo(ComboGridLines, "None", "None");
            UpdateCombo(ComboGridLines, "Horizontal", "Horizontal");
            UpdateCombo(ComboGridLines, "Vertical", "Vertical");
            UpdateCombo(ComboPagerDisplay, "First", "FirstLastNumeric");
            UpdateCombo(ComboPagerDisplay, "First + Previous", "FirstLastPreviousNext");
            UpdateCombo(ComboPagerDisplay, "Full", "FirstLastPreviousNextNumeric");
            UpdateCombo(ComboPagerDisplay, "Numeric", "Numeric");
            UpdateCombo(ComboPagerDisplay, "Previous +", "PreviousNext");
            UpdateCombo(ComboPagerDisplay, "Previous", "PreviousNextNumeric");
            UpdateCombo(ComboPageSize, "20 rows at a time", "20");
            UpdateCombo(ComboPageSize, "30 rows at a time", "30");
            UpdateCombo(ComboPageSize, "40 rows at a time", "40");
            UpdateCombo(ComboPageSize, "50 rows at a time", "50");
            UpdateCombo(ComboPageSize, "100 rows at a time", "100");
        }
        /// <summary>
        /// Same captions as the first set but with the spelling 'color', and ' Format ' as the
        /// tools label.
        /// </summary>
        private void Localised2()
        {
            zContains = "Filter contains: ";
            zFilter = "Filter";
            zfor = "for";
            zexclude = "exclude";
            zClearFiltersOn = "Clear filters on";
            zGroupBy = "Group by";
            zClearGroupBy = "Clear Group by";
            zClearFilter = "Clear all filters";
            zClearAllGroupBy = "Clear all Group by";
            UpdateToggleToolsLabel(" Format ");
            UpdateGridToolsOptions("Download size", "Pagesize");
            UpdateGridToolsOptions("Row color", "Rowcolour");
            UpdateGridToolsOptions("Alternate row", "Alternate");
            UpdateGridToolsOptions("Grid lines", "Showgridlines");
            UpdateGridToolsOptions("Download format", "PageDisplayformat");
            UpdateCombo(ComboAlternateRow, "different color", "True");
            UpdateCombo(ComboAlternateRow, "same color", "False");
            UpdateCombo(ComboGridLines, "All", "All");
            UpdateCombo(ComboGridLines, "None", "None");
            UpdateCombo(ComboGridLines, "Horizontal", "Horizontal");
            UpdateCombo(ComboGridLines, "Vertical", "Vertical");
            UpdateCombo(ComboPagerDisplay, "First", "FirstLastNumeric");
            UpdateCombo(ComboPagerDisplay, "First + Previous", "FirstLastPreviousNext");
            UpdateCombo(ComboPagerDisplay, "Full", "FirstLastPreviousNextNumeric");
            UpdateCombo(ComboPagerDisplay, "Numeric", "Numeric");
            UpdateCombo(ComboPagerDisplay, "Previous +", "PreviousNext");
            UpdateCombo(ComboPagerDisplay, "Previous", "PreviousNextNumeric");
            UpdateCombo(ComboPageSize, "20 rows at a time", "20");
            UpdateCombo(ComboPageSize, "30 rows at a time", "30");
            UpdateCombo(ComboPageSize, "40 rows at a time", "40");
            UpdateCombo(ComboPageSize, "50 rows at a time", "50");
            UpdateCombo(ComboPageSize, "100 rows at a time", "100");
        }
        private void Localised3()
        {   
           zContains = "Filter contient: ";
             zFilter = "Filter";
            zfor = "pour";
            zexclude = "exclure";
            zClearFiltersOn = "Effacer les filtres";
            zGroupBy = "Groupe par";
            zClearGroupBy = "Effacer le groupe par";
            zClearFilter = "Effacer tous les filtres";
            zClearAllGroupBy = "Effacer tous le groupe par";

             UpdateToggleToolsLabel(" options ");
            UpdateGridToolsOptions("taille du téléchargement", "Pagesize");
            UpdateGridToolsOptions("couleur de lignes", "Rowcolour");
            UpdateGridToolsOptions("lignes alternée", "Alternate");
            UpdateGridToolsOptions("lignes de grille", "Showgridlines");
            UpdateGridToolsOptions("format de téléchargement", "PageDisplayformat");
            UpdateCombo(ComboAlternateRow, "couleur différente", "True");
            UpdateCombo(ComboAlternateRow, "même couleur", "False");
            UpdateCombo(ComboGridLines, "Tous", "All");
            UpdateCombo(ComboGridLines, "Aucun", "None");
            UpdateCombo(ComboGridLines, "Horizontalement", "Horizontal");
            UpdateCombo(ComboGridLines, "Verticale", "Vertical");
            UpdateCombo(ComboPagerDisplay, "premier", "FirstLastNumeric");
            UpdateCombo(ComboPagerDisplay, "Première + Précédente", "FirstLastPreviousNext");
            UpdateCombo(ComboPagerDisplay, "Tous", "FirstLastPreviousNextNumeric");
            UpdateCombo(ComboPagerDisplay, "Numérique", "Numeric");
            UpdateCombo(ComboPagerDisplay, "Précédent +", "PreviousNext");
            UpdateCombo(ComboPagerDisplay, "Précédent", "PreviousNextNumeric");
            UpdateCombo(ComboPageSize, "20 lignes à la fois", "20");
            UpdateCombo(ComboPageSize, "30 lignes à la fois", "30");
            UpdateCombo(ComboPageSize, "40 lignes à la fois", "40");
            UpdateCombo(ComboPageSize, "50 lignes à la fois", "50");
            UpdateCombo(ComboPageSize, "100 lignes à la fois", "100");
        }
        private void Localised4()
        {
            zContains = "Filter enthält: ";
            zFilter = "filtern";
            zfor = "nach";
            zexclude = "ausschließen";
            zClearFiltersOn = "Klare Filter auf";
            zGroupBy = "Gruppe nach";
            zClearGroupBy = "Klare Gruppe nach";
            zClearFilter = "Alle Filter";
            zClearAllGroupBy = "Löschen Sie alle Gruppe durch";

             UpdateToggleToolsLabel(" Werkzeuge ");
            UpdateGridToolsOptions("Download-Größe", "Pagesize");
            UpdateGridToolsOptions("Zeile Farbe", "Rowcolour");
            UpdateGridToolsOptions("alternate Zeile", "Alternate");
            UpdateGridToolsOptions("Gitterlinien", "Showgridlines");
            UpdateGridToolsOptions("Herunterladen Format", "PageDisplayformat");
            UpdateCombo(ComboAlternateRow, "andere Farbe", "True");
            UpdateCombo(ComboAlternateRow, "gleiche Farbe", "False");
            UpdateCombo(ComboGridLines, "vollständig", "All");
            UpdateCombo(ComboGridLines, "keiner", "None");
            UpdateCombo(ComboGridLines, "Horizontal", "Horizontal");
            UpdateCombo(ComboGridLines, "vertikal", "Vertical");
            UpdateCombo(ComboPagerDisplay, "erste", "FirstLastNumeric");
            UpdateCombo(ComboPagerDisplay, "erste + vorherig", "FirstLastPreviousNext");
            UpdateCombo(ComboPagerDisplay, "vollständig", "FirstLastPreviousNextNumeric");
            UpdateCombo(ComboPagerDisplay, "numerisch", "Numeric");
            UpdateCombo(ComboPagerDisplay, "vorherig +", "PreviousNext");
            UpdateCombo(ComboPagerDisplay, "vorherig", "PreviousNextNumeric");
            UpdateCombo(ComboPageSize, "20 Zeilen gleichzeitig", "20");
            UpdateCombo(ComboPageSize, "30 Zeilen gleichzeitig", "30");
            UpdateCombo(ComboPageSize, "40 Zeilen gleichzeitig", "40");
            UpdateCombo(ComboPageSize, "50 Zeilen gleichzeitig", "50");
            UpdateCombo(ComboPageSize, "100 Zeilen gleichzeitig", "100");
        }
        /// <summary>
        /// Rewrites the first TextBlock inside the toggle's content, which must be a StackPanel.
        /// </summary>
        private void UpdateToggleToolsLabel(string newTitle)
        {
            StackPanel sp1 = ToggleTools.Content as StackPanel;
            foreach (var item in sp1.Children)
            {
                TextBlock MyTextBlock = item as TextBlock;
                if (MyTextBlock != null)
                {
                    MyTextBlock.Text = newTitle;
                    break;
                }
            }
        }
        /// <summary>
        /// Finds the option TextBlock by tag and changes only its text; every item must be a
        /// TextBlock with a Tag.
        /// </summary>
        private void UpdateGridToolsOptions(string NewContent, string MyTag)
        {
            foreach (TextBlock item in GridToolsOptions.Items) 
              {
                if (item.Tag.ToString().Equals(MyTag))
                {
                    item.Text =NewContent;
                    break;
                }
            }
        }
        /// <summary>
        /// Gives the new caption to the first item with this tag and leaves the others untouched;
        /// every item must be a ComboBoxItem with a Tag.
        /// </summary>
        private void UpdateCombo(ComboBox MyCombo,string NewContent, string MyTag)
        {
              foreach (ComboBoxItem item in MyCombo.Items)
            {
                if (item.Tag.ToString().Equals(MyTag))
                {
                    item.Content =NewContent;
                    break;
                }
            }
        }
     
        #region INotifyChange
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Raised for MyView whenever the shared view is replaced.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion
    }
}
