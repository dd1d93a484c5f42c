/*
 * A Json.NET contract resolver that keeps the normal property contracts but skips, at
 * serialization time, any property whose JSON name appears in the list given to the constructor.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace MideZo
{
    public class IgnorePropertiesResolver : DefaultContractResolver
    {
        private IEnumerable<string> _propsToIgnore;

        public IgnorePropertiesResolver(IEnumerable<string> propNamesToIgnore)
        {
            _propsToIgnore = propNamesToIgnore;
        }

        protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
        {
            var property = base.CreateProperty(member, memberSerialization);
            // The check runs each time the property is about to be written. It compares the JSON
            // name, which may differ from the member name, using default case-sensitive string
            // equality.
            property.ShouldSerialize = x => !_propsToIgnore.Contains(property.PropertyName);
            return property;
        }
    }
}
