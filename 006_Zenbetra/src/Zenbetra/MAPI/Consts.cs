/*
 * Constants naming a custom user property and MAPI property tags.
 */
namespace Zenbetra.MAPI
{
    /// <summary>
    /// Constants for Outlook extended MAPI.
    /// </summary>
    public static class Consts
    {
        public const string UserPropertyName = "ZenbetraSyncCount";
        public const string UserPropertiesGUID = "{00020329-0000-0000-C000-000000000046}";
        /// <summary>
        /// The namespace string embeds the same GUID as UserPropertiesGUID, so changing one
        /// requires changing the other.
        /// </summary>
        public const string UserPropertiesNamespace = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/";
        public const string ENTRYID = "EntryID";
        public const int UserPropertyBooleanFlag = 11;
        public const int UserPropertyIntegerFlag = 3;

        /// <summary>
        /// Each tag packs a property ID in its high 16 bits and a type in its low 16; for example,
        /// PR_SUBJECT has ID 0x0037 and type 0x001E.
        /// </summary>
        public const int PR_SUBJECT = 0x0037001E;
        public const int PR_ENTRYID = 0x0FFF0102;
        public const int PR_CREATION_TIME = 0x30070040;
        public const int PR_CLIENT_SUBMIT_TIME = 0x390040;
        public const int PR_MESSAGE_DELIVERY_TIME = 0x0E060040;
        public const int PR_IPM_SUBTREE_ENTRYID = 0x35E00102;
        public const int PR_MESSAGE_CLASS_W = 0x1A001F;
    }
}
