namespace GartaZo
{
    using System;

    /// <summary>
    /// An enum representing the possible error response codes for an exception.
    /// </summary>
    public enum ResponseCode
    {
        ///<summary>
        ///OK
        ///</summary>
        OK = 0,
        /// <summary>
        /// A required parameter is missing from the call.
        /// </summary>
        MissingRequiredParameter = 100,

        /// <summary>	
        ///Invalid parameter.	
        ///</summary>
        InvalidParameter = 101,

        /// <summary>	
        ///Unsupported operation.	
        ///</summary>
        UnsupportedOperation = 160,

        /// <summary>	
        ///Non-HTTP URL.	
        ///</summary>
        InvalidURL = 161,

        /// <summary>	
        ///Invalid contact.	
        ///</summary>
        InvalidContact = 200,

        /// <summary>	
        ///Parameter out of accepted range.	
        ///</summary>
        ParameterOutOfAcceptedRange = 50103,

        /// <summary>	
        ///Invalid payment.	
        ///</summary>
        InvalidPayment = 55001,

        /// <summary>	
        ///Credit card charge failed.	
        ///</summary>
        CreditCardChargeFailed = 55100,

        /// <summary>	
        ///Account not created.	
        ///</summary>
        CreateAccountFailed = 65001,

        /// <summary>	
        ///Account not created.	
        ///</summary>
        CreateAccountContactFailed = 65002,

        /// <summary>	
        ///Invalid appkey.	
        ///</summary>
        InvalidAppKey = 65004,

        /// <summary>	
        ///Invalid account type.	
        ///</summary>
        InvalidAccountType = 65005,

        /// <summary>	
        ///Duplicate UserName under appkey.	
        ///</summary>
        DuplicateUserNameUnderAppKey = 65006,

        /// <summary>	
        ///Duplicate appname.	
        ///</summary>
        DuplicateAppName = 65007,

        /// <summary>	
        ///Page size exceeds limit.	
        ///</summary>
        PageSizeExceedsLimit = 65008,

        /// <summary>	
        ///Deleted account.	
        ///</summary>
        DeletedAccount = 65009,

        /// <summary>	
        ///Invalid status.	
        ///</summary>
        InvalidStatus = 65010,

        /// <summary>	
        ///Invalid security response.	
        ///</summary>
        InvalidSecurityResponse = 65011,

        /// <summary>	
        ///Invalid username or password.	
        ///</summary>
        InvalidUserNameOrPassword = 65012,

        /// <summary>	
        ///Duplicate master account username.	
        ///</summary>
        DuplicateMasterAccountUserName = 65016,

        /// <summary>	
        ///Page Number Exceeded.	
        ///</summary>
        PageNumberExceeded = 65017,

        /// <summary>	
        ///Invalid contact parameter.	
        ///</summary>
        InvalidContactParameter = 65101,

        /// <summary>	
        ///AppName not found.	
        ///</summary>
        AppNameNotFound = 65102,

        /// <summary>	
        ///UserName not found for AppNamespace.	
        ///</summary>
        UserNameNotFoundUnderAppKey = 65103,

        /// <summary>	
        ///UserName not found.	
        ///</summary>
        UserNameNotFound = 65104,

        /// <summary>	
        ///Invalid username character.	
        ///</summary>
        InvalidUsernameCharacter = 65105,

        /// <summary>	
        ///Folder not found.	
        ///</summary>
        FolderNotFound = 70001,

        /// <summary>	
        ///File not found.	
        ///</summary>
        FileNotFound = 70002,

        /// <summary>	
        ///Path not found.	
        ///</summary>
        PathNotFound = 70003,

        /// <summary>	
        ///already exists.	
        ///</summary>
        AlreadyExists = 70004,

        /// <summary>	
        ///Invalid path.	
        ///</summary>
        InvalidPath = 70005,

        /// <summary>	
        ///Download path not found.	
        ///</summary>
        DownloadPathNotFound = 70006,

        /// <summary>	
        ///Metadata does not exist.	
        ///</summary>
        MetadataDoesNotExist = 70007,

        /// <summary>	
        ///Folder already exists.	
        ///</summary>
        FolderAlreadyExists = 70008,

        /// <summary>	
        ///Path too Long.	
        ///</summary>
        PathTooLong = 70009,

        /// <summary>	
        ///File/Folder Name too long.	
        ///</summary>
        FileFolderNameTooLong = 70010,

        /// <summary>	
        ///Item already shared.	
        ///</summary>
        ItemAlreadyShared = 70012,

        /// <summary>	
        ///Not shared.	
        ///</summary>
        PathNotShared = 70013,

        /// <summary>	
        ///Maximum results exceeded.	
        ///</summary>
        MaxResultsExceeded = 70015,

        /// <summary>	
        ///Invalid search parameter.	
        ///</summary>
        InvalidSearchParameter = 70016,

        /// <summary>	
        ///Metadata exists.	
        ///</summary>
        MetadataAlreadyExists = 70019,

        /// <summary>	
        ///Empty/NULL path.	
        ///</summary>
        NullOrEmptyPath = 70101,

        /// <summary>	
        ///Invalid character in path.	
        ///</summary>
        InvalidPathCharacter = 70102,

        /// <summary>	
        ///Invalid absolute path.	
        ///</summary>
        InvalidAbsolutePath = 70103,

        /// <summary>	
        ///Invalid relative path.	
        ///</summary>
        InvalidRelativePath = 70104,

        /// <summary>	
        ///File corrupt.	
        ///</summary>
        FileIntegrityError = 70106,

        /// <summary>	
        ///File metadata Error.	
        ///</summary>
        InvalidMetadata = 70107,

        /// <summary>	
        ///Invalid Range.	
        ///</summary>
        RangeNotSatisfiable = 70108,

        /// <summary>	
        ///Path is too short.	
        ///</summary>
        PathTooShort = 70109,

        /// <summary>	
        ///File offline.	
        ///</summary>
        FileOffline = 70110,

        /// <summary>	
        ///The image size exceeds limit.	
        ///</summary>
        InvalidImageDimensions = 70111,

        /// <summary>	
        ///Invalid rotate/flip type.	
        ///</summary>
        InvalidRotateFlipType = 70112,

        /// <summary>	
        ///Invalid File Type.	
        ///</summary>
        InvalidFileType = 70113,

        /// <summary>	
        ///Invalid character in filename.	
        ///</summary>
        InvalidFileFolderNameCharacter = 70114,

        /// <summary>	
        ///Tag not found.	
        ///</summary>
        TagNotFound = 70115,

        /// <summary>	
        ///Unknown image type.	
        ///</summary>
        InvalidImage = 70116,

        /// <summary>	
        ///Invalid date range.	
        ///</summary>
        InvalidDateRange = 70117,

        /// <summary>	
        ///Invalid size range.	
        ///</summary>
        InvalidSizeRange = 70118,

        /// <summary>	
        ///Invalid tag.	
        ///</summary>
        InvalidTagCharacter = 70119,

        /// <summary>	
        ///Could not understand sideload URL.	
        ///</summary>
        SideloadError = 70120,

        /// <summary>	
        ///Invalid upload request.	
        ///</summary>
        InvalidUploadRequest = 70121,

        /// <summary>	
        ///Upload Aborted.	
        ///</summary>
        UploadAborted = 70122,

        /// <summary>	
        ///Invalid image format.	
        ///</summary>
        InvalidImageFormat = 70123,

        /// <summary>	
        ///Invalid transcode output.	
        ///</summary>
        InvalidTranscodeOutput = 70124,

        /// <summary>	
        ///Invalid file format.	
        ///</summary>
        InvalidFileFormat = 70125,

        /// <summary>	
        ///Transcode failed.	
        ///</summary>
        TranscodeFailed = 70126,

        /// <summary>	
        ///Duplicate virtual zone.
        ///</summary> 
        DuplicateVirtualZone = 75001,

        /// <summary>	
        ///VirtualZone associated with child account, but no application mapped to it.	
        ///</summary>
        VitualZoneMappedToChildAccountWithoutApp = 75002,

        /// <summary>	
        ///Invalid username or password.	
        ///</summary>
        LoginFailed = 80001,

        /// <summary>	
        ///Security Error.	
        ///</summary>
        AccessDenied = 80003,

        /// <summary>	
        ///Master account not found.	
        ///</summary>
        InvalidMasterAccountID = 80004,

        /// <summary>	
        ///Subaccount not found.	
        ///</summary>
        InvalidBillableAccountID = 80005,

        /// <summary>	
        ///Session not found.	
        ///</summary>
        SessionNotFound = 80006,

        /// <summary>	
        ///Service package expired.	
        ///</summary>
        AccountExpired = 80007,

        /// <summary>	
        ///Account out of bytes.	
        ///</summary>
        OutOfBytes = 80015,

        /// <summary>	
        ///Account out of bytes (file owned by non-master account).	
        ///</summary>
        OutOfBytesNonOwner = 80016,

        /// <summary>	
        ///IP restriction violation.	
        ///</summary>
        InvalidIPAddress = 80018,

        /// <summary>	
        ///Download file size limit exceeded.	
        ///</summary>
        DownloadFileSizeLimitExceded = 80019,

        /// <summary>	
        ///Upload bandwidth limit exceeded.	
        ///</summary>
        UploadBandwidthLimitExceeded = 80020,

        /// <summary>	
        ///Storage limit exceeded.	
        ///</summary>
        StorageLimitExceeded = 80021,

        /// <summary>	
        ///Account limit is already exceeded.	
        ///</summary>
        LimitAlreadyExceeded = 80022,

        /// <summary>	
        ///The accesToken passed in is invalid.	
        ///</summary>
        InvalidAccessToken = 80023,

        /// <summary>	
        ///Invalid session token.	
        ///</summary>
        InvalidSessionToken = 80101,

        /// <summary>	
        ///Expired accessToken.	
        ///</summary>
        ExpiredAccessToken = 80102,

        /// <summary>	
        ///Expired downloadToken.	
        ///</summary>
        InvalidDownloadToken = 80103,

        /// <summary>	
        ///Your IP has been used to access account from an unusual location. It has been included in the restricted list, please contact support to be removed from the restricted list.	
        ///</summary>
        RestrictedIPAddress = 80104,

        /// <summary>	
        ///There was an error scaling and copying the image.	
        ///</summary>
        StorageNotAvailable = 85001,

        /// <summary>	
        ///Server not found.	
        ///</summary>
        ServerNotFound = 85003,

        /// <summary>	
        ///Configuration error.	
        ///</summary>
        Configuration = 90001,

        /// <summary>	
        ///SSL required.	
        ///</summary>
        SSLRequired = 90002,

        /// <summary>	
        ///Database error.	
        ///</summary>
        Database = 100001   
    }
}
