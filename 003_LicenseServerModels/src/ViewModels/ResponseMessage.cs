/*
 * Wraps a result of type T with a success flag, a UTC creation time and error text.
 */
using System;

namespace LicenseServerModels.ViewModels
{
    public class ResponseMessage<T>
    {
        /// <summary>
        /// A new response counts as successful until Error is called.
        /// </summary>
        public ResponseMessage()
        {
            Success = true;
            CreationDate = DateTime.UtcNow;
        }

        public T Data { get; set; }

        public bool Success { get; set; }

        public DateTime CreationDate { get; set; }

        public string ErrorMessage { get; set; }

        public string Message { get; set; }

        /// <summary>
        /// Takes one level of inner exception. For example, "A" with inner "B" gives "A B". A null
        /// exception leaves ErrorMessage unchanged, and Message is always overwritten, even with
        /// null.
        /// </summary>
        public void Error(Exception ex, string message = null)
        {
            Success = false;

            if (ex != null)
            {
                ErrorMessage = ex.Message;

                if (ex.InnerException != null)
                {
                    ErrorMessage += " " + ex.InnerException.Message;
                }
            }

            Message = message;
        }
    }
}
