// Stand-in for the PDFCreatorPilotLib COM library, which no registry serves and which can't run
// here: only the type that DllModelli2014 names, none of whose members it calls.
namespace PDFCreatorPilotLib
{
	public class PDFDocument4
	{
	}
}
