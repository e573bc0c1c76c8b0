/*
 * Holds the view model shown in the main area and the one shown before it, plus slots for a weigh
 * screen and an in-yard tickets view model. Setting CurrentViewModel moves the old one to
 * PreviousViewModel, resets the tickets data when the new one is a TicketsViewModel, and raises
 * CurrentViewModelChanged.
 */
using System;
using VELTEFENRunner.ViewModels;

namespace VELTEFENRunner.Stores
{
    public class NavigationStore
    {
        private ViewModelBase _currentViewModel;
        private ViewModelBase _previousViewModel;
        private WeighScreenViewModel _weighScreenViewModel;
        private TicketsViewModel _inYardTicketsViewModel;
        public ViewModelBase CurrentViewModel
        {
            get
            {
                return _currentViewModel;
            }
            set
            {
                PreviousViewModel = _currentViewModel;
                _currentViewModel = value;
                // GetType throws on null, so CurrentViewModel cannot be set to null. Because the
                // type check is exact, subclasses of TicketsViewModel are not reset.
                if (_currentViewModel.GetType() == typeof(TicketsViewModel)) { (_currentViewModel as TicketsViewModel).resetData(); }
                OnCurrentViewModelChanged();
            }
        }
        public ViewModelBase PreviousViewModel
        {
            get
            {
                return _previousViewModel;
            }
            set
            {
                _previousViewModel = value;
            }
        }
        public WeighScreenViewModel WeighScreenViewModel
        {
            get
            {
                return _weighScreenViewModel;
            }
            set
            {
                _weighScreenViewModel = value;
            }
        }

        public TicketsViewModel InYardTicketsViewModel { get => _inYardTicketsViewModel; set => _inYardTicketsViewModel = value;}

        public event Action CurrentViewModelChanged;

        private void OnCurrentViewModelChanged()
        {
            CurrentViewModelChanged?.Invoke();
        }

    }
}
