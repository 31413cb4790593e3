/*
 * Holds the results read from one signature: signer identity, certificate validity dates, flags,
 * timestamp data and validation output. SignerData is a plain property bag whose only constructor
 * takes no arguments, so instances are filled property by property. The collection and
 * MonetaryLimit fields start non-null, while ArchiveTimeStamps starts as null. The nested
 * ArchiveTimeStampData holds one archive timestamp and lives in the ArchiveTimeStamps list. No
 * member checks that the values it holds agree with each other.
 */
using System;
using System.Collections.Generic;

namespace solviTra.ESignature
{
    /// <summary>
    /// Every property reads and writes its backing field directly, except MonetaryLimit, whose
    /// setter normalises its input.
    /// </summary>
    public class SignerData
    {
        private string _signerName;
        private DateTime _signDate;
        private string _signLocation;
        private string _signReason;
        private bool _isESA;
        private bool _isESXLong;
        private int _revision;
        private int _totalRevision;
        private bool _isQualified;
        private bool _isFinancialSeal;
        private bool _hasTimestamp;
        private bool _isValid;
        private string _contactInfo;
        private string _serviceProviderName;
        private string _signerTCID;
        private string _signerOrganization;
        private string _signerDepartment;
        private string _signerTitle;
        private string _signerCountry;
        /// <summary>
        /// Defaults to the first member of enumSignType until SignType is assigned.
        /// </summary>
        private enumSignType _type;
        private string _signerEmail;
        private DateTime _CertificateStartDate;
        private DateTime _CertificateEndDate;
        private string _TimeStampServiceProviderName;
        private bool _TimeStampCertificateQualified;
        /// <summary>
        /// Unlike the other lists, this one has no initialiser, so it stays null until
        /// ArchiveTimeStamps is assigned; adding to it before then throws.
        /// </summary>
        private List<ArchiveTimeStampData> _ArchiveTimeStamps;
        private System.Security.Cryptography.X509Certificates.X509Certificate2 _TimeStampCertificate;
        private System.Security.Cryptography.X509Certificates.X509Certificate2 _SignerCertificate;
        /// <summary>
        /// Kept nullable so that "no timestamp date" can be told apart from a real date. Nothing
        /// ties it to _hasTimestamp; the two are set separately.
        /// </summary>
        DateTime? _TimeStampDate = null;
        /// <summary>
        /// These three lists start empty, so callers can Add without a null check. Their setters
        /// can still replace them with null.
        /// </summary>
        private List<string> _ValidationErrors = new List<string>();
        private List<KeyValuePair<bool, string>> _ValidationResults = new List<KeyValuePair<bool, string>>();
        private List<KeyValuePair<string, string>> _SignedAttributes = new List<KeyValuePair<string, string>>();
        /// <summary>
        /// Starts as an empty string, and the MonetaryLimit setter keeps it from ever becoming
        /// null.
        /// </summary>
        string _MonetaryLimit = "";
        private string _TimeStampCertificateThumbprint;

        /// <summary>
        /// Stored apart from TimeStampCertificate; nothing keeps the thumbprint and the certificate
        /// in step.
        /// </summary>
        public string TimeStampCertificateThumbprint
        {
            get { return _TimeStampCertificateThumbprint; }
            set { _TimeStampCertificateThumbprint = value; }
        }


        public System.Security.Cryptography.X509Certificates.X509Certificate2 SignerCertificate
        {
            get { return _SignerCertificate; }
            set { _SignerCertificate = value; }
        }


        public System.Security.Cryptography.X509Certificates.X509Certificate2 TimeStampCertificate
        {
            get { return _TimeStampCertificate; }
            set { _TimeStampCertificate = value; }
        }

        /// <summary>
        /// These three flags are already false by default. The other flags are also false, and the
        /// DateTime fields are DateTime.MinValue until set.
        /// </summary>
        public SignerData()
        {
            _isESA = false;
            _isESXLong = false;
            _hasTimestamp = false;
        }

        public bool IsValid
        {
            get { return _isValid; }
            set { _isValid = value; }
        }
        public bool TimeStampCertificateQualified
        {
            get { return _TimeStampCertificateQualified; }
            set { _TimeStampCertificateQualified = value; }
        }
        public string TimeStampServiceProviderName
        {
            get { return _TimeStampServiceProviderName; }
            set { _TimeStampServiceProviderName = value; }
        }
        public DateTime? TimeStampDate
        {
            get { return _TimeStampDate; }
            set { _TimeStampDate = value; }
        }


        /// <summary>
        /// Returns null until a list has been assigned.
        /// </summary>
        public List<ArchiveTimeStampData> ArchiveTimeStamps
        {
            get { return _ArchiveTimeStamps; }
            set { _ArchiveTimeStamps = value; }
        }



        /// <summary>
        /// The setter swaps the list reference, so a caller still holding the old list will not see
        /// items added to the new one.
        /// </summary>
        public List<string> ValidationErrors
        {
            get { return _ValidationErrors; }
            set { _ValidationErrors = value; }
        }
        public List<KeyValuePair<bool, string>> ValidationResults
        {
            get { return _ValidationResults; }
            set { _ValidationResults = value; }
        }


        /// <summary>
        /// An unset start or end date reads as DateTime.MinValue rather than null, so "not set"
        /// cannot be told from a real value by type alone.
        /// </summary>
        public DateTime CertificateStartDate
        {
            get { return _CertificateStartDate; }
            set { _CertificateStartDate = value; }
        }
        public DateTime CertificateEndDate
        {
            get { return _CertificateEndDate; }
            set { _CertificateEndDate = value; }
        }



        public string ContactInfo
        {
            get { return _contactInfo; }
            set { _contactInfo = value; }
        }

        public string SignerName
        {
            get { return _signerName; }
            set { _signerName = value; }
        }

        public string SignerCountry
        {
            get { return _signerCountry; }
            set { _signerCountry = value; }
        }

        public string SignerTCID
        {
            get { return _signerTCID; }
            set { _signerTCID = value; }
        }

        public string SignerEmail
        {
            get { return _signerEmail; }
            set { _signerEmail = value; }
        }


        public string SignerTitle
        {
            get { return _signerTitle; }
            set { _signerTitle = value; }
        }

        public string SignerOrganization
        {
            get { return _signerOrganization; }
            set { _signerOrganization = value; }
        }

        public string SignerDepartment
        {
            get { return _signerDepartment; }
            set { _signerDepartment = value; }
        }


        /// <summary>
        /// Non-nullable, so an unset sign date reads as DateTime.MinValue, unlike the nullable
        /// TimeStampDate.
        /// </summary>
        public DateTime SignDate
        {
            get { return _signDate; }
            set { _signDate = value; }
        }


        public string SignLocation
        {
            get { return _signLocation; }
            set { _signLocation = value; }
        }

        public string SignReason
        {
            get { return _signReason; }
            set { _signReason = value; }
        }


        public bool IsESA
        {
            get { return _isESA; }
            set { _isESA = value; }
        }

        public bool IsESXLong
        {
            get { return _isESXLong; }
            set { _isESXLong = value; }
        }

        /// <summary>
        /// Revision and TotalRevision are independent ints; nothing checks that Revision stays
        /// within TotalRevision.
        /// </summary>
        public int Revision
        {
            get { return _revision; }
            set { _revision = value; }
        }
        public int TotalRevision
        {
            get { return _totalRevision; }
            set { _totalRevision = value; }
        }

        public bool IsFinancialSeal
        {
            get { return _isFinancialSeal; }
            set { _isFinancialSeal = value; }
        }

        public bool IsQualified
        {
            get { return _isQualified; }
            set { _isQualified = value; }
        }
        public bool HasTimestamp
        {
            get { return _hasTimestamp; }
            set { _hasTimestamp = value; }
        }

        public string ServiceProviderName
        {
            get { return _serviceProviderName; }
            set { _serviceProviderName = value; }
        }

        public enumSignType SignType
        {
            get { return _type; }
            set { _type = value; }
        }
        public List<KeyValuePair<string, string>> SignedAttributes
        {
            get { return _SignedAttributes; }
            set { _SignedAttributes = value; }
        }
        /// <summary>
        /// The getter never returns null: assigning either null or "" stores "". For example,
        /// MonetaryLimit = null followed by a read gives "".
        /// </summary>
        public String MonetaryLimit
        {
            get { return _MonetaryLimit; }
            set
            {
                if (String.IsNullOrEmpty(value)) value = "";
                _MonetaryLimit = value;
            }
        }
        /// <summary>
        /// One entry of the ArchiveTimeStamps list. Its date is a plain DateTime, so an unset date
        /// reads as DateTime.MinValue.
        /// </summary>
        public class ArchiveTimeStampData
        {
            private bool _ArchiveTimeStampCertificateQualified;
            private string _ArchiveTimeStampServiceProviderName;
            private DateTime _ArchiveTimeStampDate;
            private System.Security.Cryptography.X509Certificates.X509Certificate2 _ArchiveTimeStampCertificate;

            /// <summary>
            /// Set separately from _ArchiveTimeStampCertificate; nothing derives one from the
            /// other.
            /// </summary>
            private string _ArchiveTimeStampCertificateThumbprint;

            public string ArchiveTimeStampCertificateThumbprint
            {
                get { return _ArchiveTimeStampCertificateThumbprint; }
                set { _ArchiveTimeStampCertificateThumbprint = value; }
            }
            public System.Security.Cryptography.X509Certificates.X509Certificate2 ArchiveTimeStampCertificate
            {
                get { return _ArchiveTimeStampCertificate; }
                set { _ArchiveTimeStampCertificate = value; }
            }
            public bool ArchiveTimeStampCertificateQualified
            {
                get { return _ArchiveTimeStampCertificateQualified; }
                set { _ArchiveTimeStampCertificateQualified = value; }
            }
            public string ArchiveTimeStampServiceProviderName
            {
                get { return _ArchiveTimeStampServiceProviderName; }
                set { _ArchiveTimeStampServiceProviderName = value; }
            }
            public DateTime ArchiveTimeStampDate
            {
                get { return _ArchiveTimeStampDate; }
                set { _ArchiveTimeStampDate = value; }
            }

        }
    }
}
