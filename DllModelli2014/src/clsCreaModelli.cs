/*
 * Keeps the folder of PDF templates and a temporary path for later work with the PDF library; the
 * templates folder stays an empty string until a folder passes the ten-file check.
 */
using PDFCreatorPilotLib;
using System;
using System.IO;
namespace DllModelli2014
{
	public partial class clsCreaModelli
	{
		private PDFDocument4 PDFPrincipale;
		private string IDs;
		private string StrTmp;
		private string PathModelli;
		private frmLista FrmL;

		public clsCreaModelli()
		{
			this.PDFPrincipale = null;
			this.IDs = "";
			// GetEnvironmentVariable returns null when TEMP is not defined, so StrTmp can be null.
			this.StrTmp = Environment.GetEnvironmentVariable("TEMP");
			this.PathModelli = "";
			this.FrmL = new frmLista();
		}

		/// <summary>
		/// Keeps Pathm as the templates folder when all ten annex templates are there, and
		/// returns the check's result.
		/// </summary>
		public bool ImpostaPathModelli(string Pathm)
		{
			bool result = this.ControllaEsistenzaModelli(Pathm);
			if (result)
			{
				// When the check fails, the previously accepted folder is kept unchanged rather
				// than cleared.
				this.PathModelli = Pathm;
			}
			return result;
		}

		private bool ControllaEsistenzaModelli(string Pathm)
		{
			// Each check runs only if the one before found its file, so the first missing template
			// returns false and the rest are never tested.
			bool result = File.Exists(Pathm + "\\AllegatoI.pdf");
			if (result)
			{
				result = File.Exists(Pathm + "\\AllegatoII.pdf");
				if (result)
				{
					result = File.Exists(Pathm + "\\AllegatoIII.pdf");
					if (result)
					{
						result = File.Exists(Pathm + "\\AllegatoIV-23febb.pdf");
						if (result)
						{
							result = File.Exists(Pathm + "\\AllegatoV_1marzo.pdf");
							if (result)
							{
								result = File.Exists(Pathm + "\\AllegatoVI.pdf");
								if (result)
								{
									result = File.Exists(Pathm + "\\AllegatoVII.pdf");
									if (result)
									{
										result = File.Exists(Pathm + "\\AllegatoVIII.pdf");
										if (result)
										{
											result = File.Exists(Pathm + "\\AllegatoIX.pdf");
											if (result)
											{
												result = File.Exists(Pathm + "\\AllegatoX.pdf");
											}
										}
									}
								}
							}
						}
					}
				}
			}
			return result;
		}
	}
}
