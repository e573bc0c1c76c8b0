using System;

using LannoRex.Api.Properties;

namespace LannoRex.Api {
    /// <summary>
    ///   Provides information about the <see cref="LannoRexUpdater.UpdateFound" /> event.
    /// </summary>
    public class UpdateFoundEventArgs : EventArgs {
        private Version _engineVersion;
        private AvailableUpdateCollection _availableUpdates;
        private UpdateInformation _selectedUpdate;

        internal UpdateFoundEventArgs(Version engineVersion, AvailableUpdateCollection availableUpdates, UpdateInformation updatesLatest) {
            _engineVersion = engineVersion;

            if (availableUpdates != null) {
                _availableUpdates = availableUpdates;
            } else {
                _availableUpdates = new AvailableUpdateCollection(new UpdateInformation[0]);
            }

            _selectedUpdate = updatesLatest;
        }

        /// <summary>
        ///   Gets the version associated with the current entry assembly.
        /// </summary>
        public Version BaseVersion { get { return _engineVersion; } }

        /// <summary>
        ///   Gets a collection of the updates that are available for download.
        /// </summary>
        public AvailableUpdateCollection AvailableUpdates { get { return _availableUpdates; } }

        /// <summary>
        ///   Gets or sets an <see cref="UpdateInformation" /> object describing the update that will be proposed.
        /// </summary>
        /// <exception cref="System.ArgumentException">
        ///   <para>
        ///     The value specified when setting <see cref="SelectedUpdate" /> is not <see langword="null" />
        ///     or a member of the current <see cref="AvailableUpdates" /> collection.
        ///   </para>
        /// </exception>
        public UpdateInformation SelectedUpdate {
            get { return _selectedUpdate; }
            set {
                if ((value != null) && !this._availableUpdates.Contains(value)) {
                    throw new ArgumentException(Resources.InvalidUpdateFoundSelection, "value");
                }
                _selectedUpdate = value;
            }
        }
    }
}
