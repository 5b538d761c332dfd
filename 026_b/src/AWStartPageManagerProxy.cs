/*
 * Acts as the host-side proxy for a start page manager: the constructor stores the host callback,
 * window handle, language and application name and resets the shared static file lists, and
 * GetStartPageManager lazily obtains the manager singleton, registers this proxy with it,
 * initializes it against the host window and builds its panels. ResetStartPage and Uninit detach
 * the proxy from the manager so that a later GetStartPageManager call starts over. Dispose runs
 * Uninit, which also clears the static lists and the static pointer to the proxy.
 */
using System;
using System.Collections.Generic;

public unsafe partial class AWStartPageManagerProxy : PrivoLor.IGarroNoStartPageManagerProxy, IDisposable
{
	/// <summary>
	/// Start page window handle returned by Initialize's out parameter; zero until a start page has
	/// been built.
	/// </summary>
	long									m_handleCreatedWindow;
	HWND__					*				m_appWindowHandle;
	PrivoLor.eApplicationEX					m_eApp;
	PrivoLor.eLanguageEX				m_nLangId;

	/// <summary>
	/// Null until GetStartPageManager succeeds, and set back to null by ResetStartPage and Uninit.
	/// </summary>
	PrivoLor.GarroNoStartPageManager	m_pStartPageManager;

	/// <summary>
	/// These six lists are static, so every proxy shares them; the constructor replaces them and
	/// Uninit sets them to null.
	/// </summary>
	static List<String> 			g_sampleFilePaths;
	static List<String>  			g_sampleFileNames;
	static List<String>  			g_sampleImageFiles;
	static List<String> 			g_recentFilePaths;
	static List<String> 			g_recentFileNames;
	static List<String> 			g_recentImageFiles;

	/// <summary>
	/// True only while GetStartPageManager is setting up the manager, so a call that re-enters
	/// during Initialize or createPanels gets the partly built manager instead of starting a second
	/// setup.
	/// </summary>
	bool m_bCreatingStartPage;

	/// <summary>
	/// Refers to the most recently constructed proxy and is cleared by Uninit.
	/// </summary>
	static AWStartPageManagerProxy g_pStartPageManagerProxy;

	String _ApplicationName;

	CCommandsToAW *					_callbackAW;

	void createPanels()
	{
		createResourcesPanel();

		// The category name depends on the language: French gets "Exemples" and every other
		// language gets "Examples". It is set after the resources panel and before the samples
		// panel.
		String strNameCategoryTemplate;
		if (PrivoLor.eLanguageEX.fr_FR == m_nLangId)
			strNameCategoryTemplate = "Exemples";
		else
			strNameCategoryTemplate = "Examples";
		m_pStartPageManager.SetNameCategoryTemplate(strNameCategoryTemplate);

		createSamplesPanel();
	}

	void createMyProjectsPanel()
	{
		String strNameCategoryTemplate;
		if (m_nLangId == PrivoLor.eLanguageEX.fr_FR)
			strNameCategoryTemplate = "Exemples";
		else
			strNameCategoryTemplate = "Examples";

		m_pStartPageManager.SetNameCategoryTemplate(strNameCategoryTemplate);
	}

	/// <summary>
	/// The language is cast to the enum and the window handle to a pointer without any range check.
	/// Building a second proxy replaces the shared lists and the static proxy pointer.
	/// </summary>
	public AWStartPageManagerProxy(CCommandsToAW *callbackAD, char *strApplicationName, int appWindowHandle, int language)
	{
		_callbackAW = callbackAD;
		g_sampleFilePaths = new List<String>();
		g_sampleFileNames = new List<String>();
		g_sampleImageFiles = new List<String>();

		g_recentFilePaths = new List<String>();
		g_recentFileNames = new List<String>();
		g_recentImageFiles = new List<String>();
		
		this.m_eApp = PrivoLor.eApplicationEX.kArchiWizard;
		this.m_nLangId = (PrivoLor.eLanguageEX)language;
		this.m_appWindowHandle = (HWND__ *)appWindowHandle;
		m_handleCreatedWindow = 0;

		m_bCreatingStartPage = false;
		m_pStartPageManager = null;

		g_pStartPageManagerProxy = this;

		_ApplicationName = new String(strApplicationName);
	}

	private void Uninit()
	{
		if (m_pStartPageManager != null)
		{
			m_pStartPageManager.SetStartPageManagerProxy(null);
			m_pStartPageManager = null;
		}

		g_pStartPageManagerProxy = null;

		g_sampleFilePaths = null;
		g_sampleFileNames = null;
		g_sampleImageFiles = null;

		g_recentFilePaths = null;
		g_recentFileNames = null;
		g_recentImageFiles = null;
	}

	public PrivoLor.GarroNoStartPageManager  GetStartPageManager()
	{
		// With no host window, no manager is created and callers get null.
		if (m_appWindowHandle == null)
			return null;
		if (m_bCreatingStartPage)
			return m_pStartPageManager;

		if (m_pStartPageManager == null)
		{
			// If GetInstance returns null, the field stays null and the next call tries again.
			PrivoLor.GarroNoStartPageManager pStartPageManager = PrivoLor.GarroNoStartPageManager.GetInstance();
			m_pStartPageManager = pStartPageManager;
			m_bCreatingStartPage = true;

			if (pStartPageManager != null)
			{
				pStartPageManager.SetStartPageManagerProxy(this);

				long start_page_window_handle = 0;

				NativeMethods.GetBackgroundImageFilename();

				// The manager is given the host window, language, application kind and name. It
				// returns the start page window handle through the out parameter, which is then
				// stored for GetWindowHandle.
				m_pStartPageManager.Initialize((long)m_appWindowHandle,
										m_nLangId,
										PrivoLor.eApplicationEX.kArchiWizard,
										out start_page_window_handle,
										_ApplicationName,
										null);

				m_pStartPageManager.UseSmallImages(true);

				m_handleCreatedWindow = start_page_window_handle;
				createPanels();
			}
			// Setup is over: after ResetStartPage the next call builds a new start page.
			m_bCreatingStartPage = false;

		}
		return m_pStartPageManager;
	}

	public virtual long						GetDWGPreviewBitmap(
														String strFullFileName,
														int nWidth, 
														int nHeight)
	{
		// Returns long.MinValue for every file and size.
		return long.MinValue;
	}

	public long						GetWindowHandle()
	{
		return m_handleCreatedWindow;
	}

	public void						ResetStartPage()
	{
		// Only detaches the proxy; the stored window handle and the shared lists stay as they are.
		if (m_pStartPageManager != null)
		{
			m_pStartPageManager.SetStartPageManagerProxy(null);
			m_pStartPageManager = null;
		}
	}

	protected virtual void Dispose(bool disposing)
	{
		if (disposing)
		{
			Uninit();
		}
	}

	public void Dispose()
	{
		Dispose(true);
		GC.SuppressFinalize(this);
	}
}
