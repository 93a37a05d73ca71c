/*
 * Declares the delegates and enumerations used for licensing: completion and exception handlers,
 * license status codes, key encodings, key field types and key operation results, with explicit
 * numeric values where they are set.
 */
namespace Visual.Micro.Utils.Licensing
{
    using System;
    
    /// <summary>
    /// Hash callback that takes input and output word arrays with their sizes given in bits, and
    /// returns a uint.
    /// </summary>
    internal delegate uint HashCallback(uint[] data, uint dataBits, uint[] hashedData, uint hashBits);

    public delegate void LicensingCompleteEventHandler();
    public delegate void LicensingExceptionEventHandler(Exception ex);

    public enum LICENSE_STATUS
    {
        Valid               = 0,
        InvalidHardwareId   = 12,
        Expired             = 13,
        InvalidActivationKey    = 14,
    }

    public enum LicenseKeyEncoding
    {
        None        = 0,
        Base32X     = 5,
        Base64      = 6,
    }

    public enum LicenseKeyFieldType
    {
        Raw		    = 0,
        Integer		= 1,
        String		= 2,
        Date14		= 3,
        Date16		= 4,
    }

    public enum LicenseKeyStatus
    {
        Success,
        GenericError,
        OutOfMemory,
        FieldNotFound,
        BufferTooSmall,
        InvalidXml,
        InvalidLicenseKey,
        InvalidKeyEncoding,
        InvalidParameter,
        InvalidSignatureSize,
        UnsupportedVersion,
    }
}
