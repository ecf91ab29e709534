// Stand-in for the licensing ActiveX control (LicenseControlLib / AxLicenseControlLib), which cannot
// be had here. It stands for a licence server that holds no licence, so it always refuses: no
// operation succeeds and no challenge is answered. Nothing (setting, file or switch) makes it pass.
using System.ComponentModel;
using System.Windows.Forms;

namespace LicenseControlLib
{
    public enum PSLICENSE_ERRORCODE
    {
        PSLicense_OK = 0,
        PSLICENSE_ERROR_SUCCESS = 0,
        PSLicense_LIMITED_TRIAL = 1,
        PSLicense_DECLINED = 2,
        PSLicense_NO_LICENSE = 3
    }

    public enum LICENSESIMOPERATION { CHECK, UNLOAD, UPGRADE, AcquireLicense, VerifyLicense, ReleaseLicense }

    public enum GARVAVIA_PRODUCT { FLM_SERVER = 10 }
}

namespace AxLicenseControlLib
{
    using LicenseControlLib;

    /// <summary>A plain Control (Mono's AxHost throws on use) with the members the callers use.</summary>
    public class AxLicenseActiveXControl : Control, ISupportInitialize
    {
        public AxHost.State OcxState { get; set; }
        public GARVAVIA_PRODUCT product { get; private set; }
        public int Family { get { return 0; } }
        public int DaysLeft { get { return 0; } }

        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>Records the product asked about; with no licence held, every operation is refused.</summary>
        public PSLICENSE_ERRORCODE Op(LICENSESIMOPERATION operation, GARVAVIA_PRODUCT prod, int major, int minor)
        {
            product = prod;
            return PSLICENSE_ERRORCODE.PSLicense_NO_LICENSE;
        }

        public string GetErrorString(PSLICENSE_ERRORCODE code, LICENSESIMOPERATION operation, GARVAVIA_PRODUCT prod)
        {
            return string.Format("No licence is available for {0} ({1}): {2}.", prod, operation, code);
        }

        /// <summary>No licence is held, so there is no serial number.</summary>
        public string GetSerialNumber() { return ""; }

        /// <summary>Without a licence key the control has no answer to a challenge.</summary>
        public int Reserved(int kind, uint challenge) { return 0; }
    }
}
