/*
 * Ticket list control that fills a search combo box with the grid's column headers and filters the
 * grid's rows by ticket number as the user types. Each key-up stores the search box text in
 * _searchstr, and the filter predicate reads that field for every row. An empty box removes the
 * filter so all tickets show again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Data;
using wcfDataService;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using VELTEFENRunner.ViewModels;
using System.ComponentModel;

namespace VELTEFENRunner.Views
{
    /// <summary>
    /// Interaction logic for TicketsView.xaml
    /// </summary>
    public partial class TicketsView : UserControl
    {
        public TicketsView()
        {
            InitializeComponent();
            foreach (DataGridColumn column in TicketsGrid.Columns)
            {

                cBoxSearch.Items.Add(column.Header.ToString());

            }
            // Preselects the second header and then disables the combo box, so the chosen column
            // has no effect; filtering always matches on Ticket_Number.
            cBoxSearch.SelectedIndex = 1;

            cBoxSearch.IsEnabled = false;
        }
        public List<Ticket> AllTickets;

        private string _searchstr;

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {

        }

        private void SearchBox_KeyUp(object sender, KeyEventArgs e)
        {
            if (sender is TextBox)
            {
                _searchstr = (sender as TextBox).Text;
                if (!String.IsNullOrEmpty(_searchstr))
                {
                    ICollectionView cv = CollectionViewSource.GetDefaultView(TicketsGrid.ItemsSource);
                    // Setting Filter makes the default view re-run the predicate against the new
                    // _searchstr, so the grid updates on each keystroke.
                    cv.Filter = filter;
                }
                else
                {
                    ICollectionView cv = CollectionViewSource.GetDefaultView(TicketsGrid.ItemsSource);
                    cv.Filter = null;
                }
                
            }
        }

        private bool filter(object item)
        {
            // Rows with no ticket number are hidden while a search is active. Both sides are
            // lower-cased, so "AB12" matches the search "b1".
            if ((item as Ticket).Ticket_Number != null)
            {
                if ((item as Ticket).Ticket_Number.ToLower().Contains(_searchstr.ToLower()))
                    return true;
                else
                    return false;
            }
            else return false;

        }
    }
}
