/*
 * Serializable data holders: a partner license made of partner, private and client keys, and an
 * RSA block holding an encrypted key, IV and item as strings.
 */
namespace PrivaRa.PartnerCommunication
{
    using System;
    using System.Security.Cryptography;
    using System.Xml.Serialization;

    [Serializable]
    public class PartnerLicense
    {
        public string PartnerKey { get; set; }

        public string PrivateKey { get; set; }

        public string ClientKey { get; set; }

    }

    [Serializable]
    public class RSABlock
    {
        public string EncKey { get; set; }
        public string EncIV { get; set; }
        public string EncItem { get; set; }

    }
}
