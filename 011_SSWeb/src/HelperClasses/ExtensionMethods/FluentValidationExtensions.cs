using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Web;

namespace SSWeb.HelperClasses.ExtensionMethods
{
    public static class FluentValidationExtensions
    {
        /// <summary>
        /// Converts a FluentValidation ValidationResult into an enumerable IEnumerable of ValidationResults
        /// </summary>
        /// <param name="validationResult">The validationResult to convert</param>
        /// <returns>IEnumerable of ValidationResults</returns>
        public static IEnumerable<ValidationResult> ToValidationResult(this FluentValidation.Results.ValidationResult validationResult)
        {
            // Each FluentValidation error becomes one result naming its single property, and error
            // order is kept. No errors gives an empty sequence, evaluated lazily.
            return validationResult.Errors.Select(item => new ValidationResult(item.ErrorMessage, new List<string> { item.PropertyName }));
        }
    }
}
