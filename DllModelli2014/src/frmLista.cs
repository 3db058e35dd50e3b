using System.Windows.Forms;
namespace DllModelli2014
{
	public partial class frmLista : Form
	{
	}
}
