using System;
using System.Security.Permissions;

namespace LannoRex.Api {
    /// <summary>
    ///   Represents an error raised while updating.
    /// </summary>
    [Serializable]
    public class UpdateException : Exception {
        /// <summary>
        ///   Initializes a new instance of the <see cref="UpdateException"/> class.
        /// </summary>
        public UpdateException() { }

        /// <summary>
        ///   Initializes a new instance of the <see cref="UpdateException"/> class with a specified message.
        /// </summary>
        /// <param name="message">The error message.</param>
        public UpdateException(string message) : base(message) { }

        /// <summary>
        ///   Initializes a new instance of the <see cref="UpdateException"/> class with a specified message
        ///   and a reference to the inner exception that is the cause of this exception.
        /// </summary>
        /// <param name="message">The error message.</param>
        /// <param name="inner">The <see cref="Exception" /> that is the cause of this exception.</param>
        public UpdateException(string message, Exception inner) : base(message, inner) { }

        /// <summary>
        ///   Initializes a new instance of the <see cref="UpdateException" /> class
        ///   with serialized data.
        /// </summary>
        /// <param name="info">The <see cref="System.Runtime.Serialization.SerializationInfo" /> that holds the serialized object data.</param>
        /// <param name="context">The <see cref="System.Runtime.Serialization.StreamingContext" /> that contains contextual information about the source or destination.</param>
        protected UpdateException(System.Runtime.Serialization.SerializationInfo info,
            System.Runtime.Serialization.StreamingContext context)
            : base(info, context) { }
    }
}
