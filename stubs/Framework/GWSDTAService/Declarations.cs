// Stand-in for the DTA service framework's GWSDTAService interfaces and enums: the application
// component and proxy contracts, the logger contract, the log levels and the service's error codes.
using System.Collections.Generic;

namespace GWSDTAService
{
    /// <summary>A part that the service starts once at application start.</summary>
    public partial interface IApplicationComponent
    {
        void Start(IEnumerable<Config> configs, Database db, ILogger logger);
    }

    /// <summary>The service's access to the configs of the companies.</summary>
    public partial interface IApplicationProxy
    {
        Config GetConfig(string companyCode);
    }

    public partial interface ILogger
    {
        void Trace(LogLevel level, string message);
        void Trace(LogLevel level, MessageBuilder message);
    }

    /// <summary>Every level the adapters name, in one enum (Error and ERROR are both in use).</summary>
    public enum LogLevel
    {
        Debug,
        Detailed,
        Hint,
        NormalWithProperties,
        INFO,
        Warning,
        Error,
        ERROR,
        FATAL
    }

    /// <summary>The service's error codes; Okay and NoFault are the same success.</summary>
    public enum ErrorCodeEnum
    {
        Okay = 0,
        NoFault = Okay,
        OrderValidation,
        ConfigurationErrorPublishGroupAndPartnerCompanyCode,
        PermissionNumberUnknown,
        ContractorNotSupport
    }
}
