using System.Data;

namespace EvneNex.DB
{
    public static class DatabaseExtensions
    {
        /// <summary>
        /// Adds a parameter with a specified value to an IDbCommand object.
        /// </summary>
        /// <param name="command">The IDbCommand object to add the parameter to.</param>
        /// <param name="parameterKey">The key or name of the parameter.</param>
        /// <param name="parameterValue">The value of the parameter.</param>
        public static void AddParameterWithValue(this IDbCommand command, string parameterKey, object parameterValue)
        {
            IDbDataParameter parameter = command.CreateParameter();
            parameter.ParameterName = parameterKey;
            parameter.Value = parameterValue;
            command.Parameters.Add(parameter);
        }
    }
}
