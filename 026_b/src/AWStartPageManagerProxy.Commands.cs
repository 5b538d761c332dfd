using System;
using System.Collections.Generic;

public unsafe partial class AWStartPageManagerProxy
{
	/// <summary>
	/// A click on the start page goes to the host as its command code and a native copy of the
	/// data, freed once the host has returned.
	/// </summary>
	public void IssueCommand(PrivoLor.eCommandsEX nCommand, String strData)
	{
		if (_callbackAW == null)
			return;

		using (msclr.interop.marshal_context context = new msclr.interop.marshal_context())
		{
			char* data;
			context._clean_up_list.AddLast(new msclr.interop.UnmanagedStringHandle(&data, strData));
			_callbackAW->IssueCommand((int)nCommand, data);
		}
	}

	public void GetDisplayStartPageRegistryPath(ref String strRegPath)
	{
		if (_callbackAW != null)
			strRegPath = _callbackAW->GetDisplayStartPageRegistryPath();
	}

	/// <summary>
	/// The host's recent files become the Recent Files tiles; each tile goes on top, so the oldest
	/// is added first and the host's first file ends on top.
	/// </summary>
	void createResourcesPanel()
	{
		// The lists outlive ResetStartPage, so a rebuilt start page shows the same files.
		int nCount = _callbackAW == null || g_recentFilePaths.Count > 0 ? 0 : _callbackAW->GetRecentFileCount();
		for (int i = 0; i < nCount; i++)
		{
			String strPath = _callbackAW->GetRecentFile(i);
			g_recentFilePaths.Add(strPath);
			g_recentFileNames.Add(System.IO.Path.GetFileNameWithoutExtension(strPath));
			g_recentImageFiles.Add(null);
		}

		for (int i = g_recentFilePaths.Count - 1; i >= 0; i--)
			m_pStartPageManager.AddItemRecentlyClosed(g_recentImageFiles[i], g_recentFileNames[i], g_recentFilePaths[i]);
	}

	/// <summary>
	/// The host's samples go under the template category, one subcategory per folder, in the
	/// host's order.
	/// </summary>
	void createSamplesPanel()
	{
		// The lists outlive ResetStartPage, so a rebuilt start page shows the same files.
		int nCount = _callbackAW == null || g_sampleFilePaths.Count > 0 ? 0 : _callbackAW->GetSampleFileCount();
		for (int i = 0; i < nCount; i++)
		{
			String strPath = _callbackAW->GetSampleFile(i);
			g_sampleFilePaths.Add(strPath);
			g_sampleFileNames.Add(System.IO.Path.GetFileNameWithoutExtension(strPath));
			g_sampleImageFiles.Add(null);
		}

		List<String> folders = new List<String>();
		foreach (String strPath in g_sampleFilePaths)
		{
			String strFolder = System.IO.Path.GetDirectoryName(strPath);
			if (!folders.Contains(strFolder))
			{
				folders.Add(strFolder);
				m_pStartPageManager.AddSubcategory(strFolder, System.IO.Path.GetFileName(strFolder));
			}
		}

		for (int i = g_sampleFilePaths.Count - 1; i >= 0; i--)
			m_pStartPageManager.AddItemSubcategory(System.IO.Path.GetDirectoryName(g_sampleFilePaths[i]), g_sampleImageFiles[i], g_sampleFileNames[i], g_sampleFilePaths[i]);
	}
}
