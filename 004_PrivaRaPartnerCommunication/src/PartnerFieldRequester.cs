using System.Security.Cryptography;
using System.ServiceModel;
using System.ServiceModel.Channels;
using Microsoft.Win32;

namespace PrivaRa.PartnerCommunication
{
}
