using System;
using RenviVik;
using ServiceInterchanger.Interchangers.Files.Gets;
using ServiceInterchanger.Interchangers.Files.Posts;
using ServiceInterchanger.Interchangers.Net.Complex;

namespace AMEngine
{
    public partial class Engine
    {
        /// <summary>
        /// Log target (file) and log rule of the service's NLog.config that the maintenance
        /// window reads, clears and switches.
        /// </summary>
        private const string csServiceLogTargetName = "auditServiceLog";
        private const string csServiceLogRuleName = "log";

        /// <summary>
        /// The service's archive and temp folders, as paths below the root it hands files out
        /// from (receivefile).
        /// </summary>
        private const string csServiceArchivesFolder = "Archives";
        private const string csServiceTempFolder = "Temp";

        /// <summary>
        /// True when the service answers. A service that refuses this client (other interchanger
        /// version, clock too far off, proxy or server error) throws with its message.
        /// </summary>
        public bool ServerIsAvailable()
        {
            Logging.TraceEnterMethods(this);
            bool lbResult = new CheckServerAvailability().SendRequest();
            Logging.TraceLeaveMethods(this);
            return lbResult;
        }

        /// <summary>
        /// True when the service can read its database.
        /// </summary>
        public bool DatabaseIsAvailable()
        {
            Logging.TraceEnterMethods(this);
            bool lbResult;
            try
            {
                DAOReadDatabaseInfo();
                lbResult = true;
            }
            catch (Exception ex)
            {
                moLogger.Error("DatabaseIsAvailable: {0}", ex.Message);
                lbResult = false;
            }
            Logging.TraceLeaveMethods(this);
            return lbResult;
        }

        /// <summary>
        /// Logs the current user on to the service with the manager's scope and the bindings of
        /// the licences. OK signs the engine on; the other states say why the service refused,
        /// and rsServerMessage holds what the server compared with (its binding, or its message
        /// when the interchanger versions differ).
        /// </summary>
        public BaseInterchangerComplex.LicenseStatus ServerLogon(ref string rsServerMessage)
        {
            Logging.TraceEnterMethods(this);
            BaseInterchangerComplex.LicenseStatus leStatus;
            try
            {
                leStatus = new Logon().SendRequest("AM", BindingVendor ?? "", BindingCustomer ?? "", ref rsServerMessage);
            }
            catch (Exception ex) when (ex.Message.ToUpper().Contains("INKOMPATIBLE"))
            {
                rsServerMessage = ex.Message;
                leStatus = BaseInterchangerComplex.LicenseStatus.IncompatibleInterchangerVersion;
            }
            mbSignedOn = leStatus == BaseInterchangerComplex.LicenseStatus.OK;
            if (mbSignedOn)
            {
                auditDAO.Records.UsersRecord loUser = DAOReadUser(CurrentWinUser);
                msCurrentUserName = loUser?.Name;
            }
            Logging.TraceLeaveMethods(this);
            return leStatus;
        }

        /// <summary>
        /// Restarts the service.
        /// </summary>
        public void ServiceRestart()
        {
            Logging.TraceEnterMethods(this);
            new RestartService().SendRequest();
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Hands a new licence file to the service, which checks it before it takes it.
        /// </summary>
        public void ServiceLicense(string psFQLicenseFilename)
        {
            Logging.TraceEnterMethods(this);
            new ApplyNewServiceLicense().SendRequest(psFQLicenseFilename);
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// The service's log files, zipped, saved as psFQTargetZip.
        /// </summary>
        public void ReceiveZippedLogFiles(string psFQTargetZip)
        {
            Logging.TraceEnterMethods(this);
            new ReceiveZippedLogFiles().SendRequest(psFQTargetZip, csServiceLogTargetName);
            Logging.TraceLeaveMethods(this);
        }

        public void DeleteServiceLogFiles()
        {
            Logging.TraceEnterMethods(this);
            new DeleteLogFiles().SendRequest(csServiceLogTargetName);
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// "get": the service's log level; "set": switches it to Debug (lnDebugLevel) or back to
        /// Info and returns the new level.
        /// </summary>
        public string GetSetNLogDebugLevel(string psAction, bool lnDebugLevel)
        {
            Logging.TraceEnterMethods(this);
            string lsLevel = new GetSetNLogDebugLevel().SendRequest(csServiceLogRuleName, psAction, lnDebugLevel);
            Logging.TraceLeaveMethods(this);
            return lsLevel;
        }

        /// <summary>
        /// Deletes a file of the service's temp folder (e.g. a working copy).
        /// </summary>
        public void DeleteTempFile(string psTmpFileName)
        {
            Logging.TraceEnterMethods(this);
            new DeleteTempFile().SendRequest(psTmpFileName);
            Logging.TraceLeaveMethods(this);
        }
    }
}
