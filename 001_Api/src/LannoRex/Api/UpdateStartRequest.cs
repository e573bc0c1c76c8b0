/*
 * Holds a product id, name, major and minor version, and an UpdateStartingResponse as plain
 * settable properties, with no logic of its own.
 */
using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using LannoRex.Api.Properties;

namespace LannoRex.Api
{
    internal class UpdateStartRequest
    {
        /// <summary>
        /// Hiding each backing field in the debugger leaves only the property shown, so no value
        /// appears twice.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private Guid productId;
        public Guid ProductId
        {
            get => productId; set => productId = value;
        }
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string productName;
        public string ProductName
        {
            get => productName; set => productName = value;
        }
        /// <summary>
        /// Both version parts accept any integer, including negative ones, as nothing here checks
        /// them.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int majorVersion;
        public int MajorVersion
        {
            get => majorVersion; set => majorVersion = value;
        }
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int minorVersion;
        public int MinorVersion
        {
            get => minorVersion; set => minorVersion = value;
        }
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private UpdateStartingResponse response;
        public UpdateStartingResponse Response
        {
            get => response; set => response = value;
        }
    }
}
