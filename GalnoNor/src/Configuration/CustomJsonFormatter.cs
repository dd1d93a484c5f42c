/*
 * Turns each Serilog event into one compact JSON object. Timestamp, level and message come first,
 * then exception details if there is one. Each event property then goes either to the top level
 * under an adjusted name or, when its name starts with "metadata.", into a nested "metadata"
 * object. Format hands the event to CreateLogEntry, which uses the level, name and value helpers
 * below, with ConvertPropertyValue recursing through nested values. No state is kept between
 * events.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Serilog.Events;
using Serilog.Formatting;
using System;
using System.IO;
using System.Linq;

namespace GalnoNor.Configuration
{
    public class CustomJsonFormatter : ITextFormatter
    {
        private static readonly JsonSerializer _serializer = new JsonSerializer
        {
            NullValueHandling = NullValueHandling.Ignore,
            DateFormatHandling = DateFormatHandling.IsoDateFormat,
            DateTimeZoneHandling = DateTimeZoneHandling.Utc
        };

        public void Format(LogEvent logEvent, TextWriter output)
        {
            var logEntry = CreateLogEntry(logEvent);
            // WriteLine adds a newline after the single-line JSON, so the output holds one entry
            // per line.
            output.WriteLine(logEntry);
        }

        private string CreateLogEntry(LogEvent logEvent)
        {
            // The timestamp is converted to UTC with millisecond precision and a literal Z. The
            // level is uppercased, so Information is written as "INFO" and Fatal as "CRITICAL".
            var logEntry = new JObject
            {
                // Campos principais no formato solicitado
                ["timestamp"] = logEvent.Timestamp.UtcDateTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ"),
                ["level"] = MapLogLevel(logEvent.Level).ToUpper(),
                ["message"] = logEvent.RenderMessage()
            };

            // Exception (se existir)
            if (logEvent.Exception != null)
            {
                // Only the exception's type name, message and stack trace are written; inner
                // exceptions are not walked.
                logEntry["exception"] = logEvent.Exception.GetType().Name;
                logEntry["exceptionMessage"] = logEvent.Exception.Message;
                logEntry["stackTrace"] = logEvent.Exception.StackTrace;
            }

            // Metadata separado
            var metadata = new JObject();
            var hasMetadata = false;

            // Propriedades customizadas como metadata
            foreach (var kvp in logEvent.Properties)
            {
                // Later writes to the same key overwrite earlier ones, including the fixed fields:
                // a property named "Message" is renamed to "message" and replaces the rendered
                // message.
                var propertyName = kvp.Key;
                var propertyValue = kvp.Value;
                
                // Ignora campos internos do Serilog
                if (IsInternalField(propertyName))
                    continue;
                
                // Campos que vão para metadata.*
                if (propertyName.StartsWith("metadata."))
                {
                    // For example "metadata.Classe" becomes the key "Classe" inside the nested
                    // metadata object.
                    var metadataKey = propertyName.Substring("metadata.".Length);
                    metadata[metadataKey] = ConvertPropertyValue(propertyValue);
                    hasMetadata = true;
                }
                else
                {
                    // Campos padrão
                    var jsonKey = NormalizePropertyName(propertyName);
                    
                    // Tratamento especial para durationMs
                    if (jsonKey == "durationMs" && propertyValue is ScalarValue scalarValue)
                    {
                        // An int or long is kept as a number and any other non-null scalar is
                        // parsed as int: "150" becomes 150, while "abc" or "1.5" leaves the field
                        // out. A null scalar, such as an empty int?, is also left out. A
                        // durationMs that is not a scalar skips this branch and goes through
                        // ConvertPropertyValue instead.
                        if (scalarValue.Value is int || scalarValue.Value is long)
                        {
                            logEntry["durationMs"] = JToken.FromObject(scalarValue.Value);
                        }
                        else if (scalarValue.Value != null)
                        {
                            // Tenta converter string para int
                            if (int.TryParse(scalarValue.Value.ToString(), out var intValue))
                            {
                                logEntry["durationMs"] = intValue;
                            }
                            // Se não conseguir converter, ignora o campo durationMs
                        }
                    }
                    else
                    {
                        logEntry[jsonKey] = ConvertPropertyValue(propertyValue);
                    }
                }
            }

            // Adiciona metadata apenas se há campos adicionais
            if (hasMetadata && metadata.Count > 0)
            {
                // The metadata object is attached only after at least one "metadata." property was
                // seen, so events without any have no "metadata" key.
                logEntry["metadata"] = metadata;
            }


            // Formatting.None keeps the entry on a single line, which the line-per-entry output
            // depends on.
            return logEntry.ToString(Formatting.None);
        }
        
        /// <summary>
        /// Fatal is reported as "Critical", and any level not listed, such as Verbose, falls back
        /// to "Info".
        /// </summary>
        private string MapLogLevel(LogEventLevel level)
        {
            return level switch
            {
                LogEventLevel.Debug => "Debug",
                LogEventLevel.Information => "Info",
                LogEventLevel.Warning => "Warning",
                LogEventLevel.Error => "Error",
                LogEventLevel.Fatal => "Critical",
                _ => "Info"
            };
        }
        
        /// <summary>
        /// Listed names get fixed keys; "ThreadId" becomes "thread" and "operation" becomes
        /// "method". Any other name only has its first character lowered.
        /// </summary>
        private string NormalizePropertyName(string name)
        {
            return name switch
            {
                "ThreadId" => "thread",
                "MachineName" => "machineName",
                "ProcessId" => "processId",
                "service" => "service",
                "module" => "module",
                "operation" => "method",
                "class" => "class",
                "correlationId" => "correlationId",
                "environment" => "environment",
                "userId" => "userId",
                "loja" => "loja",
                "durationMs" => "durationMs",
                "Level" => "level",
                "Message" => "message",
                // Converte PascalCase para camelCase para outros campos
                _ => CamelCase(name)
            };
        }
        
        /// <summary>
        /// Only the first character changes: "HttpStatus" becomes "httpStatus" and "URL" becomes
        /// "uRL".
        /// </summary>
        private string CamelCase(string input)
        {
            if (string.IsNullOrEmpty(input))
                return input;

            if (input.Length == 1)
                return input.ToLowerInvariant();
                
            return char.ToLowerInvariant(input[0]) + input.Substring(1);
        }
        
        private bool IsInternalField(string name)
        {
            var internalFields = new[]
            {
                "@t", "@mt", "@l", "@i", "@x", "@r", "SourceContext"
            };
            
            // The match ignores case, so "sourcecontext" is skipped as well.
            return internalFields.Contains(name, StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Maps each Serilog value kind to JSON. Scalars go through JToken.FromObject, structures
        /// become objects keyed by property name and sequences become arrays, converting each
        /// element recursively. Dictionaries become objects keyed by the string form of each key,
        /// and any other kind becomes JSON null.
        /// </summary>
        private JToken ConvertPropertyValue(LogEventPropertyValue value)
        {
            if (value is ScalarValue scalarValue)
            {
                if (scalarValue.Value == null)
                    return JValue.CreateNull();
                    
                return JToken.FromObject(scalarValue.Value);
            }

            if (value is StructureValue structureValue)
            {
                var jsonObject = new JObject();
                foreach (var prop in structureValue.Properties)
                {
                    jsonObject[prop.Name] = ConvertPropertyValue(prop.Value);
                }
                return jsonObject;
            }

            if (value is SequenceValue sequenceValue)
            {
                return new JArray(sequenceValue.Elements.Select(ConvertPropertyValue));
            }

            if (value is DictionaryValue dictionaryValue)
            {
                var jsonObject = new JObject();
                foreach (var kvp in dictionaryValue.Elements)
                {
                    // A null key is written as "null". Keys that print the same, such as 1 and
                    // "1", collide, and the later value wins.
                    var key = kvp.Key.Value?.ToString() ?? "null";
                    jsonObject[key] = ConvertPropertyValue(kvp.Value);
                }
                return jsonObject;
            }

            return JValue.CreateNull();
        }
    }
}
