/*
 * WCF service contract that PartnerFieldClient implements and forwards: four partner requests
 * return GetXMLForPartnerRes, and TestService takes and returns a plain string.
 */
using System.ServiceModel;

namespace PrivaRa.PartnerCommunication
{
    [ServiceContract]
    public interface IFieldService
    {
        [OperationContract]
        GetXMLForPartnerRes GetFieldListForPartner(GetPartnerFieldListReq req);
        [OperationContract]
        GetXMLForPartnerRes GetFieldsForPartner(GetFieldsForPartnerReq req);
        [OperationContract]
        GetXMLForPartnerRes GetDeltasForPartner(GetDeltasForPartnerReq req);
        /// <summary>
        /// Takes the same request type as GetDeltasForPartner, so only the operation name tells the
        /// two apart.
        /// </summary>
        [OperationContract]
        GetXMLForPartnerRes GetPhotoDeltasForPartner(GetDeltasForPartnerReq req);
        [OperationContract]
        string TestService(string TestString);
    }
    
}
