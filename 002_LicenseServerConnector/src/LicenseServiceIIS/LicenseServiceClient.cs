namespace LicenseServerConnector.LicenseServiceIIS {
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    internal partial class LicenseServiceClient : System.ServiceModel.ClientBase<LicenseServerConnector.LicenseServiceIIS.ILicenseService>, LicenseServerConnector.LicenseServiceIIS.ILicenseService {
        
        public LicenseServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public LicenseServerModels.ViewModels.ResponseMessage<byte[]> GetLicense(LicenseServerModels.ViewModels.LicenseFilterViewModel filter) {
            return base.Channel.GetLicense(filter);
        }
        
        public System.Threading.Tasks.Task<LicenseServerModels.ViewModels.ResponseMessage<byte[]>> GetLicenseAsync(LicenseServerModels.ViewModels.LicenseFilterViewModel filter) {
            return base.Channel.GetLicenseAsync(filter);
        }
        
        public LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.License> AddLicense(LicenseServerModels.Models.License license) {
            return base.Channel.AddLicense(license);
        }
        
        public System.Threading.Tasks.Task<LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.License>> AddLicenseAsync(LicenseServerModels.Models.License license) {
            return base.Channel.AddLicenseAsync(license);
        }
        
        public LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.License> EditLicense(LicenseServerModels.Models.License license) {
            return base.Channel.EditLicense(license);
        }
        
        public System.Threading.Tasks.Task<LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.License>> EditLicenseAsync(LicenseServerModels.Models.License license) {
            return base.Channel.EditLicenseAsync(license);
        }
        
        public LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.Product> GetProduct(System.Guid id, string name, string version) {
            return base.Channel.GetProduct(id, name, version);
        }
        
        public System.Threading.Tasks.Task<LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.Product>> GetProductAsync(System.Guid id, string name, string version) {
            return base.Channel.GetProductAsync(id, name, version);
        }
        
        public LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.Product> AddProduct(LicenseServerModels.Models.Product product) {
            return base.Channel.AddProduct(product);
        }
        
        public System.Threading.Tasks.Task<LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.Product>> AddProductAsync(LicenseServerModels.Models.Product product) {
            return base.Channel.AddProductAsync(product);
        }
        
        public LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.Product> EditProduct(LicenseServerModels.Models.Product product) {
            return base.Channel.EditProduct(product);
        }
        
        public System.Threading.Tasks.Task<LicenseServerModels.ViewModels.ResponseMessage<LicenseServerModels.Models.Product>> EditProductAsync(LicenseServerModels.Models.Product product) {
            return base.Channel.EditProductAsync(product);
        }
    }
}
