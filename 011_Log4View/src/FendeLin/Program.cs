/*
 * Runs the message-detail plug-in outside Log4View by hosting it in a plain form. It loads the MEF
 * exports from the DLLs in the program's folder and takes an ICustomControlFactory. It then builds
 * one sample LogMessage with the custom fenratra_* fields and a matching temp XML file, and
 * registers that message with a Log4ViewApi as the current message. Finally it creates the
 * control, attaches it to that API, docks it and runs the message loop.
 */
using System;
using System.ComponentModel.Composition.Hosting;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Prosa.Log4View.Extensibility;
using Prosa.Log4View.Message;

namespace FendeLin
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // Compose the plug-ins in the program's folder, as Log4View does with its plug-in folder.
            var container = new CompositionContainer(new DirectoryCatalog(AppDomain.CurrentDomain.BaseDirectory, "*.dll"));
            // First() throws InvalidOperationException when no DLL in the folder exports the
            // factory. If several do, only the first is used.
            ICustomControlFactory factory = container.GetExportedValues<ICustomControlFactory>().First();

            string dataFile = Path.Combine(Path.GetTempPath(), "fenratra_data.xml");
            string data = "<XPlm>\r\n  <Transaction>\r\n    <Aliasname>SAMPLE</Aliasname>\r\n  </Transaction>\r\n</XPlm>";
            // The file has to exist because the view shows its open-folder button only when
            // File.Exists holds for the fenratra_data_file path.
            File.WriteAllText(dataFile, data);
            var message = new LogMessage { Id = 1, Message = "Sample message", Time = DateTime.UtcNow, Level = "INFO",
                Logger = "FendeLin", Host = Environment.MachineName, Thread = "1", Exception = "System.Exception: sample" };
            // These keys are the ones the detail view reads through GetField.
            message.Fields["fenratra_context"] = "Sample context";
            message.Fields["fenratra_location"] = "FendeLin.Program.Main";
            message.Fields["fenratra_user"] = Environment.UserName;
            message.Fields["fenratra_data"] = data;
            message.Fields["fenratra_data_file"] = dataFile;

            var api = new Log4ViewApi();
            var view = new MessageView();
            view.Messages.Add(message);
            api.MessageViews.Add(view);
            api.CurrentMessage = message;

            CustomControl control = factory.CreateCustomControl();
            // The control is attached here, before Application.Run shows the form and raises its
            // Load event, which reads base.API.
            api.AddControl(control);
            control.Dock = DockStyle.Fill;
            var form = new Form { Text = factory.MenuCaption, Width = 1216, Height = 680 };
            form.Controls.Add(control);
            Application.Run(form);
        }
    }
}
