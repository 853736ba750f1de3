// Stand-in for the one Visual Basic runtime member that fails under Mono: Interaction.GetObject with
// no path (attach to the running program) answers error 429 there. Declared in XMLOUTtoFEMAP's own
// namespace, it is found before Microsoft.VisualBasic.Interaction, so Module1's calls stay as written;
// it creates the object by its ProgId, and MsgBox goes on to the Visual Basic runtime.
using Microsoft.VisualBasic;

namespace XMLOUTtoFEMAP
{
    internal static class Interaction
    {
        public static object GetObject(string PathName, string Class)
        {
            return Microsoft.VisualBasic.Interaction.CreateObject(Class, "");
        }

        public static MsgBoxResult MsgBox(object Prompt, MsgBoxStyle Buttons = MsgBoxStyle.OkOnly, object Title = null)
        {
            return Microsoft.VisualBasic.Interaction.MsgBox(Prompt, Buttons, Title);
        }
    }
}
