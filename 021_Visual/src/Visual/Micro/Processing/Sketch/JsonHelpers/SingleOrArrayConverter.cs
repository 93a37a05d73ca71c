/*
 * Lets a JSON property typed List<T> accept either a single object or an array. A lone object is
 * deserialized as T and wrapped in a one-element list, while an array is handed to the serializer
 * as the whole list type. The converter only reads: CanWrite is false, so Json.NET writes lists
 * without it, and WriteJson throws if it is called anyway.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;

namespace Visual.Micro.Processing.Sketch.JsonHelpers
{
    class SingleOrArrayConverter<T> : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(List<T>);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // Tokens other than an object or array start, such as null or a scalar, come back as
            // null.
            object retVal = null;
            if (reader.TokenType == JsonToken.StartObject)
            {
                T instance = (T)serializer.Deserialize(reader, typeof(T));
                retVal = new List<T>() { instance };
            }
            else if (reader.TokenType == JsonToken.StartArray)
            {
                retVal = serializer.Deserialize(reader, objectType);
            }

            return retVal;
        }

        public override bool CanWrite
        {
            get { return false; }
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            throw new NotSupportedException();
        }
    }
}
