namespace LicenseServerConnector.LicenseServiceIIS {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="LicenseServiceIIS.ILicenseService")]
    internal interface ILicenseService {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ILicenseService/GetLicense", ReplyAction="http://tempuri.org/ILicenseService/GetLicenseResponse")]
        LicenseServerModels.ViewModels.ResponseMessage<byte[]> GetLicense(LicenseServerModels.ViewModels.LicenseFilterViewModel filter);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ILicenseService/GetLicense", ReplyAction="http://tempuri.org/ILicenseService/GetLicenseResponse")]
        System.Threading.Tasks.Task<LicenseServerModels.ViewModels.ResponseMessage<byte[]>> GetLicenseAsync(LicenseServerModels.ViewModels.LicenseFilterViewModel filter);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ILicenseService/AddLicense", ReplyAction="http://tempuri.org/ILicenseService/AddLicenseResponse")]
        LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.License> AddLicense(LicenseServerModels.Models.License license);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ILicenseService/AddLicense", ReplyAction="http://tempuri.org/ILicenseService/AddLicenseResponse")]
        System.Threading.Tasks.Task<LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.License>> AddLicenseAsync(LicenseServerModels.Models.License license);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ILicenseService/EditLicense", ReplyAction="http://tempuri.org/ILicenseService/EditLicenseResponse")]
        LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.License> EditLicense(LicenseServerModels.Models.License license);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ILicenseService/EditLicense", ReplyAction="http://tempuri.org/ILicenseService/EditLicenseResponse")]
        System.Threading.Tasks.Task<LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.License>> EditLicenseAsync(LicenseServerModels.Models.License license);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IProductService/GetProduct", ReplyAction="http://tempuri.org/IProductService/GetProductResponse")]
        LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.Product> GetProduct(System.Guid id, string name, string version);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IProductService/GetProduct", ReplyAction="http://tempuri.org/IProductService/GetProductResponse")]
        System.Threading.Tasks.Task<LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.Product>> GetProductAsync(System.Guid id, string name, string version);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IProductService/AddProduct", ReplyAction="http://tempuri.org/IProductService/AddProductResponse")]
        LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.Product> AddProduct(LicenseServerModels.Models.Product product);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IProductService/AddProduct", ReplyAction="http://tempuri.org/IProductService/AddProductResponse")]
        System.Threading.Tasks.Task<LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.Product>> AddProductAsync(LicenseServerModels.Models.Product product);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IProductService/EditProduct", ReplyAction="http://tempuri.org/IProductService/EditProductResponse")]
        LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.Product> EditProduct(LicenseServerModels.Models.Product product);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IProductService/EditProduct", ReplyAction="http://tempuri.org/IProductService/EditProductResponse")]
        System.Threading.Tasks.Task<LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.Product>> EditProductAsync(LicenseServerModels.Models.Product product);
    }
}
