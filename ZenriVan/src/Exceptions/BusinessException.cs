/*
 * Base exception for business-rule failures, with CamposInvalidosException as a subtype for
 * invalid fields. Both only forward an optional message to Exception.
 */
using System;

namespace ZenriVan.Exceptions
{
    public class BusinessException : Exception
    {
        public BusinessException()
        {
        }

        public BusinessException(string message) : base(message)
        {
        }
    }
    
    public class CamposInvalidosException : BusinessException
    {
        public CamposInvalidosException()
        {
        }

        public CamposInvalidosException(string message) : base(message)
        {
        }
    }
}
