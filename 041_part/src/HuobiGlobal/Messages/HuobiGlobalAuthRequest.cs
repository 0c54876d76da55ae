/*
 * Holds the fields of an authentication message as plain string properties, each mapped by
 * Newtonsoft.Json attributes to the JSON key it is written under; nothing here checks, formats or
 * computes a value, so callers must set every property, the signature included, before
 * serializing.
 */
namespace HuobiGlobal.Messages
{
    using Newtonsoft.Json;
    /// <summary>
    /// Every field starts as null, and with default serializer settings an unset property is
    /// written as a JSON null rather than left out.
    /// </summary>
    internal class HuobiGlobalAuthRequest : HuobiGlobalMessage
    {
        private string op;
        private string type;
        private string accessKey;
        private string signatureMethod;
        private string signatureVersion;
        private string timestamp;
        private string signature;
        [JsonProperty(PropertyName="op")]
        public string Op
        {
            get
            {
                return this.op;
            }
            set
            {
                this.op = value;
            }
        }
        [JsonProperty(PropertyName="type")]
        public string Type
        {
            get
            {
                return this.type;
            }
            set
            {
                this.type = value;
            }
        }
        /// <summary>
        /// The C# name and the JSON key differ here, so renaming the property keeps the key
        /// AccessKeyId, while editing this attribute changes it.
        /// </summary>
        [JsonProperty(PropertyName="AccessKeyId")]
        public string AccessKey
        {
            get
            {
                return this.accessKey;
            }
            set
            {
                this.accessKey = value;
            }
        }
        [JsonProperty(PropertyName="SignatureMethod")]
        public string SignatureMethod
        {
            get
            {
                return this.signatureMethod;
            }
            set
            {
                this.signatureMethod = value;
            }
        }
        [JsonProperty(PropertyName="SignatureVersion")]
        public string SignatureVersion
        {
            get
            {
                return this.signatureVersion;
            }
            set
            {
                this.signatureVersion = value;
            }
        }
        [JsonProperty(PropertyName="Timestamp")]
        public string Timestamp
        {
            get
            {
                return this.timestamp;
            }
            set
            {
                this.timestamp = value;
            }
        }
        /// <summary>
        /// The backing fields are private and carry no attributes, so each value is serialized
        /// once, through its property, under the attribute's name.
        /// </summary>
        [JsonProperty(PropertyName="Signature")]
        public string Signature
        {
            get
            {
                return this.signature;
            }
            set
            {
                this.signature = value;
            }
        }
    }
}
