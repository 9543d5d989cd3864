/*
 * Describes permissions. A Permission has a serial number, a validity category and a status.
 * PermissionError ties a serial number to its ErrorInformation, and BlockPermissionCallItem wraps
 * one serial number for a block call. PermissionStatusEnum lists four states and is also used by
 * the sales type ConsumptionItem.
 */
using System.Xml.Serialization;


namespace LorvaNor
{
    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/permission")]
    public class Permission
    {
        public string SerialNumber { get; set; }

        public string ValidityCategoryId { get; set; }

        public PermissionStatusEnum Status { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/permission")]
    public class PermissionError
    {
        public PermissionError()
        {
        }

        /// <summary>
        /// Keeps the given ErrorInformation object itself, unlike CancelationError, which copies
        /// its fields.
        /// </summary>
        public PermissionError(string permissionSerialNumber, ErrorInformation errorInformation)
        {
            PermissionSerialNumber = permissionSerialNumber;
            ErrorInformation = errorInformation;
        }

        public string PermissionSerialNumber { get; set; }

        public ErrorInformation ErrorInformation { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/permission")]
    public class BlockPermissionCallItem
    {
        public string PermissionSerialNumber { get; set; }
    }

    [System.Serializable]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/permission")]
    public enum PermissionStatusEnum
    {
        /// <summary>
        /// As the first member, this is what any PermissionStatusEnum property reads when left
        /// unset, not Unknown.
        /// </summary>
        CurrentlyValid,

        Blocked,

        Canceled,

        Unknown,
    }
}
