/*
 * Checks that clsCreaModelli.ImpostaPathModelli accepts a folder only while all ten expected
 * attachment PDFs are present under their exact names, suffixes included.
 */
using System.IO;
using Xunit;
namespace DllModelli2014.Tests
{
	public class clsCreaModelliTests
	{
		[Fact]
		public void ImpostaPathModelliAccettaSoloUnaCartellaConTuttiIModelli()
		{
			// A fresh random temp folder keeps runs from seeing each other's files.
			string cartella = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
			string[] nomi = { "I", "II", "III", "IV-23febb", "V_1marzo", "VI", "VII", "VIII", "IX", "X" };
			foreach (string nome in nomi)
			{
				File.WriteAllText(Path.Combine(cartella, "Allegato" + nome + ".pdf"), "");
			}
			clsCreaModelli modelli = new clsCreaModelli();
			Assert.True(modelli.ImpostaPathModelli(cartella));

			// Dropping only the suffix from one file's name is enough to get the folder rejected.
			File.Move(Path.Combine(cartella, "AllegatoIV-23febb.pdf"), Path.Combine(cartella, "AllegatoIV.pdf"));
			Assert.False(modelli.ImpostaPathModelli(cartella));
			File.Delete(Path.Combine(cartella, "AllegatoIV.pdf"));
			Assert.False(modelli.ImpostaPathModelli(cartella));
			Directory.Delete(cartella, true);
		}
	}
}
