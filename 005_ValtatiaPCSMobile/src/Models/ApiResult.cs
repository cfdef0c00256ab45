/*
 * Carries either a call's result object or the exception it raised.
 */
using System;

namespace Valtatia.PCS.Mobile.Models
{
    public class ApiResult
    {
        public object Result { get; set; }
        public Exception ErrorException { get; set; }
    }
}
