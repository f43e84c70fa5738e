public enum FileType
{
    /// <summary>
    /// Values 3 to 15 are not defined.
    /// </summary>
    OS_OTA = 0,

    APK = 1,
                 
    IDLE_LOGO = 2,

    /**
    * Identifies media files.
    */
    MEDIA_FILE = 16,

    /**
    * Identifies media packages.
    */
    MEDIA_PACKAGE = 17,
}
