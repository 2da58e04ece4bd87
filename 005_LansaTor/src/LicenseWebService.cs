namespace LansaTor.MelretroLicensing
{
    using System.Web.Services;
    using System.Web.Services.Protocols;

    // Client of the Melretro licensing server's web service. RegWiz sets the Url and calls Register.
    [WebServiceBinding(Name = "LicenseWebServiceSoap", Namespace = "http://tempuri.org/")]
    public class LicenseWebService : SoapHttpClientProtocol
    {
        [SoapDocumentMethod("http://tempuri.org/Register")]
        public string Register(string oldHash, string newHash, string name, string key, string productId, string version)
        {
            return (string)base.Invoke("Register", new object[] { oldHash, newHash, name, key, productId, version })[0];
        }
    }
}
