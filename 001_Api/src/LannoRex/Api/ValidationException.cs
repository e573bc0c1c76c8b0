using System;
using System.Security.Permissions;

namespace LannoRex.Api {
    /// <summary>
    ///   Represents an error raised when validation fails.
    /// </summary>
    [Serializable]
    public class ValidationException : Exception {
        /// <summary>
        ///   Initializes a new instance of the <see cref="ValidationException"/> class.
        /// </summary>
        public ValidationException() { }

        /// <summary>
        ///   Initializes a new instance of the <see cref="ValidationException"/> class with a specified message.
        /// </summary>
        /// <param name="message">The error message.</param>
        public ValidationException(string message) : base(message) { }

        /// <summary>
        ///   Initializes a new instance of the <see cref="ValidationException"/> class with a specified message
        ///   and a reference to the inner exception that is the cause of this exception.
        /// </summary>
        /// <param name="message">The error message.</param>
        /// <param name="inner">The <see cref="Exception" /> that is the cause of this exception.</param>
        public ValidationException(string message, Exception inner) : base(message, inner) { }

        /// <summary>
        ///   Initializes a new instance of the <see cref="ValidationException" /> class
        ///   with serialized data.
        /// </summary>
        /// <param name="info">The <see cref="System.Runtime.Serialization.SerializationInfo" /> that holds the serialized object data.</param>
        /// <param name="context">The <see cref="System.Runtime.Serialization.StreamingContext" /> that contains contextual information about the source or destination.</param>
        protected ValidationException(System.Runtime.Serialization.SerializationInfo info,
            System.Runtime.Serialization.StreamingContext context)
            : base(info, context) { }
    }
}
