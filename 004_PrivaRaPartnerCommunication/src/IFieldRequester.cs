/*
 * Declares, under a fixed interface GUID, requests for partner field lists, field data, deltas and
 * photo deltas; each takes credentials, the ID store service URI, a license file location and a
 * partner key.
 */
using System;
using System.Runtime.InteropServices;

namespace PrivaRa.PartnerCommunication
{
    [Guid("d467e1c3-ffbe-46cd-a76b-03005e91b881")]
    public interface IFieldRequester
    {
        string GetFieldList(string Username, string Password, string IDStoreServiceURI, string LicenseFileLocation, string PartnerKey);
        string GetFields(string Username, string Password, string IDStoreServiceURI, string LicenseFileLocation, string PartnerKey);
        /// <summary>
        /// The delta calls also take LatestDataVersion, and the photo variant adds PhotoIDField as
        /// its first parameter.
        /// </summary>
        string GetDeltas(string Username, string Password, string IDStoreServiceURI, string LicenseFileLocation, string PartnerKey, string LatestDataVersion);
        string GetPhotoDeltas(string PhotoIDField, string Username, string Password, string IDStoreServiceURI, string LicenseFileLocation, string PartnerKey, string LatestDataVersion);
        string TestService(string TestString, string IDStoreServiceURI);
    }

}
