using System;

namespace LannoRex.Api {
    /// <summary>
    ///   Provides information about the <see cref="LannoRexUpdater.UpdateStarting" /> event.
    /// </summary>
    public class UpdateStartingEventArgs : EventArgs {
        private string _application;
        private string _customData;
        private bool _isController;
        private UpdateStartingResponse _response;

        internal UpdateStartingEventArgs(string initiatingApplication, string customData, bool isController, UpdateStartingResponse response) {
            _application = initiatingApplication;
            _customData = customData;
            _isController = isController;
            _response = response;
        }

        /// <summary>
        ///   Gets the full path of the initiating application when called by the controlling application.
        /// </summary>
        public string InitiatingApplicationPath { get { return _application; } }

        /// <summary>
        ///   Gets the custom data string from the controlling application, if provided.
        /// </summary>
        public string CustomData { get { return _customData; } }

        /// <summary>
        ///   Gets a <see cref="Boolean" /> indicating that this application is providing the wait feature for the
        ///   primary updater callback.
        /// </summary>
        public bool IsInitiatingController { get { return _isController; } }

        /// <summary>
        ///   Gets or sets a <see cref="UpdateStartingResponse" /> value indicating how the updater should
        ///   respond to this event.
        /// </summary>
        public UpdateStartingResponse Response {
            get { return _response; }
            set { _response = value; }
        }
    }
}
