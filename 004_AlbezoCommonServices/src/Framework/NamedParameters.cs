using System;

namespace Albezo.CommonServices.Framework
{
    /// <summary>
    /// Class to create a set of named parameters with the specified prefix e.g. CreateNamedParameters("@param"); e.g. creates @param0, @param1 etc.
    /// </summary>
    /// <example>var namedParams = new NamedParameters("@param"); var parameters = namedParams.Create(20); returns @param0, @param1 etc.</example>
    public class NamedParameters
    {
        private int _index;

        private string[] _namedParams;

        private readonly string _prefix;

        public NamedParameters(string prefix)
        {
            _prefix = prefix;
        }

        private NamedParameters()
        {
        }

        /// <summary>
        /// Generate a set of named parameters
        /// </summary>
        /// <param name="total">the total number of named parameters to generate</param>
        /// <returns>A string array containing the set of named parameters.</returns>
        public string[] Create(int total)
        {
            // Zero or a negative total throws.
            if (total <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(total));
            }

            // A new array each call, so arrays returned earlier are not changed.
            _namedParams = new string[total];

            for (var i = 0; i < total; i++)
            {
                _namedParams[i] = $"{_prefix}{_index++}";
            }
            return _namedParams;
        }
    }
}
