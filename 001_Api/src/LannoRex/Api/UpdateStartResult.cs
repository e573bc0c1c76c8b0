/*
 * Holds a product id, revision, title, description, priority and an UpdateStartingResponse as
 * plain settable properties. Nothing here checks, converts or ties together any of these values.
 */
using System;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Diagnostics;
using LannoRex.Api.Properties;
using System.Diagnostics.CodeAnalysis;

namespace LannoRex.Api
{
    internal class UpdateStartResult
    {
        /// <summary>
        /// Each backing field is hidden from the debugger, so only its property appears there.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private Guid productId;
        public Guid ProductId
        {
            get => productId; set => productId = value;
        }
        /// <summary>
        /// Revision and Priority take any integer, with no range or ordering enforced here.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int revision;
        public int Revision
        {
            get => revision; set => revision = value;
        }
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string title;
        public string Title
        {
            get => title; set => title = value;
        }
        /// <summary>
        /// Title and Description are stored as given, so null or empty strings are accepted.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string description;
        public string Description
        {
            get => description; set => description = value;
        }
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int priority;
        public int Priority
        {
            get => priority; set => priority = value;
        }
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private UpdateStartingResponse response;
        public UpdateStartingResponse Response
        {
            get => response; set => response = value;
        }
    }
}
