/*
 * Holds the state that component indexers share: the owning application, a staging folder, a
 * folder of contributed index files and the index file. It also keeps a list of non-fatal errors
 * that are recorded instead of thrown.
 */
using Visual.Micro.TorneZaAPI;
using Visual.Micro.ContentAPI.contributions.ui;
using System;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;
using JsonSerializer = Newtonsoft.Json.JsonSerializer;

#pragma warning disable 1591
namespace Visual.Micro.ContentAPI.contributions
{
	public class MicroComponentsIndexerBase
	{
		public MCUApplication mcuApp;
		public DirectoryInfo stagingFolder;

		internal DirectoryInfo contributedIndexFilesFolder;
		public FileInfo indexFile;
		/// <summary>
		/// Wraps the message and its cause in an IndexException and appends it, so the caller can
		/// carry on.
		/// </summary>
		public void SilentErrorAdd(string msg,Exception ex)
		{
			IndexException ix = new IndexException(msg,ex);
			SilentErrorList.Add(ix);
		}
		
		private List<IndexException> _SilentErrorList;
		public List<IndexException> SilentErrorList
		{
			get
			{
				// The list is created lazily, so the getter never returns null. Setting null makes
				// the next read start a fresh empty list.
				if (_SilentErrorList==null) _SilentErrorList = new List<IndexException>();
				return _SilentErrorList;
			}
			set { _SilentErrorList = value; }
		}
		public class IndexException : Exception
		{
			public IndexException(string msg,Exception ex ) :base(msg,ex) {}
		}
	}
}
#pragma warning restore 1591
