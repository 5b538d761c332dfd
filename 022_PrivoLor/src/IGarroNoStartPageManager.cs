namespace PrivoLor
{
    /// <summary>
    /// Available products
    /// </summary>
public enum eApplicationEX
{
    /// <summary>
    /// These numeric values may be exchanged with the host application, so existing values must not
    /// be renumbered.
    /// </summary>
    kAdvanceCAD = 0,
    kAdvanceSteel = 1,
    kAdvanceConcrete = 2,
    kAdvanceDesign = 3,
    kCADKON = 4,
    kConcreteBimDesigners = 5,
    kArchiWizard = 6,
    kSteelConnectionBimDesigners = 7,
    kRevitPowerPack = 8,
    kAdvanceSteelPowerPack = 9

};


    /// <summary>
    /// Kind of the category linked to custom links in the Content.xml file
    /// </summary>
public enum eCategorySubItemEX
{
    kLicenseInfo1 = 0,
    kLicenseInfo2 = 1,
    kSPInfo = 2,
    kPublishedDocuments = 3,
    kYoutube = 4,
    kForum = 5,
    kWordpress = 6,
    kTwitter = 7,
    kFacebook = 8,
    kLinkedIn = 9
};


    /// <summary>
    /// Category type
    /// </summary>
public enum eCategoryTypeEX
{
    kLink = 0,
    kNormal = 1
};


    /// <summary>
    /// Commands with parameters returned by the group action
    /// </summary>
public enum eCommandsEX
{
    kNew = 0,
    kOpen = 1,
    kOpenFile = 2,
    kCustom1 = 3,
    kCustom2 = 4,
    kCustom3 = 5,
    kCustom4 = 6,
    kCustom5 = 7,
    /// <summary>
    /// Named with an e prefix, unlike the others; value 8 must stay as it is.
    /// </summary>
    eDelete = 8,
    kHelp = 9,
    kSysCloseAppCommand = 10
};

    /// <summary>
    /// The languages that Welvidex activity offer
    /// </summary>
public enum eLanguageEX
{
    /// <summary>
    /// GetTranslation maps each value to a column; a new language needs a matching Translation
    /// attribute and switch case, otherwise it falls back to English.
    /// </summary>
    en_US = 0,
    en_UK = 1,
    en_CA = 2,
    fr_FR = 3,
    fr_CA = 4,
    cs_CZ = 5,
    de_DE = 6,
    es_ES = 7,
    it_IT = 8,
    pl_PL = 9,
    pt_PT = 10,
    ru_RU = 11,
    ro_RO = 12,
    /// <summary>
    /// The trailing comma is allowed in C#; a new entry added after it takes the next value, 14.
    /// </summary>
    sk_SK = 13,
};


    /// <summary>
    /// Commands in the left dashboard only in WelneRel2.0
    /// </summary>
public enum ePanelCategoryEX
{
    /// <summary>
    /// Custom1 to Custom5 take 15 to 19, matching the order of the five custom commands.
    /// </summary>
    kDefault = 0,
    kOpen = 1,
    kNew = 2,
    kNotifications = 3,
    kLicenseManagement = 4,
    kGAM = 5,
    kStartingGuide = 6,
    kServicePacks = 7,
    kDocumentation = 8,
    kFAQs = 9,
    kForum = 10,
    kNews = 11,
    kEvents = 12,
    kWebResources = 13,
    kCustomerProjects = 14,
    kCustom1 = 15,
    kCustom2 = 16,
    kCustom3 = 17,
    kCustom4 = 18,
    kCustom5 = 19
};

    /// <summary>
    /// Commands in the left dashboard in PrivoLor.
    /// </summary>
public enum ePanelEX
{
    kMyProjects = 0,
    kSamples = 1,
    kVideos = 2,
    kResources = 3,
    kAdvantages = 4,
    kOnline = 5
};

    /// <summary>
    /// Overriden interface of GrAutoCAD to manage the dashboard
    /// </summary>
public interface IGarroNoStartPageManagerProxy
{
    void IssueCommand(eCommandsEX nCommand, string strData);

    /// <summary>
    /// Returns the bitmap as a long; the caller must know how to interpret that value.
    /// </summary>
    long GetDWGPreviewBitmap(string strFullFileName, int nWidth, int nHeight);

    /// <summary>
    /// The path is passed by ref, so the implementation fills in the caller's string.
    /// </summary>
    void GetDisplayStartPageRegistryPath(ref string strRegPath);

}

}
