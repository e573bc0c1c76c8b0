/*
 * Pairs a display name with a NavigateCommand. When executed, the command builds a view model from
 * the given factory and makes it current in the navigation store.
 */
using System;
using VELTEFENRunner.Commands;
using VELTEFENRunner.Stores;
using VELTEFENRunner.ViewModels;

namespace VELTEFENRunner.Models
{
    public class NavigateToPageModel
    {
        public string Name { get; set; }
        public NavigateCommand navCommand { get; set; }
        public NavigateToPageModel(NavigationStore navStore, Func<ViewModelBase> baseViewModel, string name)
        {
            navCommand = new NavigateCommand(navStore, baseViewModel);
            Name = name;
        }
    }
}
