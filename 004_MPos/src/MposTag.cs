/// <summary>
/// Long-backed tag codes for file-transfer fields; long is needed because several values exceed the
/// int range.
/// </summary>
public enum MposTag : long
{
    FILE_NAME_TAG = 2676391952,
    FILE_TYPE_TAG = 2676391953,
    FILE_OWNER_TAG = 2676391954,
    FILE_CRC32_TAG = 2676391956,
    FILE_FAST_MODE_TAG = 2676391956,

    FILE_SIZE_TAG = 10454578,
    FILE_DATA_TAG = 10454579,
    FILE_LAST_PACKET_TAG = 10454580,

    FILE_DATA_OFFSET = 10454591
}
