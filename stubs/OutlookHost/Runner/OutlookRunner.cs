// Stands in for Outlook itself, the host that loads the add-in: it builds an in-memory profile (a primary
// Exchange mailbox with Inbox, Sent Items, Deleted Items, Drafts and Outbox), creates the add-in as Add-in
// Express does for its ProgId, raises the host's start events on an STA thread with a WinForms message
// loop, plays what a user does through typed commands, and raises the shutdown events.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using AddinExpress.MSO;
using Microsoft.Office.Core;
using Redemption;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace OutlookHost.Runner
{
    public class OutlookRunner
    {
        public const string Commands = "send [to | subject | body [| file]], receive from | subject | body, select <folder> <n>, open <folder> <n>, "
            + "reply|replyall <folder> <n>, forward <folder> <n> [| to], delete <folder> <n>, click <control id or name>, offline, online, list <folder>, wait <seconds>, quit";

        /// <summary>
        /// Only these three ribbons get the before-load and before-create events; Outlook also asks
        /// an add-in for the ribbons of other windows, such as appointment, contact or task
        /// inspectors, which never appear here.
        /// </summary>
        private static readonly Dictionary<string, ADXRibbons> Ribbons = new Dictionary<string, ADXRibbons>
        {
            ["Microsoft.Outlook.Explorer"] = ADXRibbons.msrOutlookExplorer,
            ["Microsoft.Outlook.Mail.Compose"] = ADXRibbons.msrOutlookMailCompose,
            ["Microsoft.Outlook.Mail.Read"] = ADXRibbons.msrOutlookMailRead,
        };

        private readonly TextWriter _out;
        private readonly string _user;
        private readonly Dictionary<string, ADXRibbonComponent> _controls = new Dictionary<string, ADXRibbonComponent>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<ADXRibbonComponent, ADXRibbonComponent> _parents = new Dictionary<ADXRibbonComponent, ADXRibbonComponent>();
        private ADXOutlookAppEvents _events;
        private RDOStore _store;
        private Outlook.Explorer _explorer;
        private static Control _ui;
        private bool _quitRequested;

        public OutlookRunner(TextWriter output, string user)
        {
            _out = TextWriter.Synchronized(output);
            _user = user;
        }

        public MapiProfile Profile { get; private set; }

        public Outlook.Application OutlookApp { get; private set; }

        public ADXAddinModule Addin { get; private set; }

        /// <summary>Outlook has shut down (Quit and AddinBeginShutdown raised).</summary>
        public bool Closed { get; private set; }

        /// <summary>Outlook has shut down, after a quit command or the add-in's own Quit.</summary>
        public event Action Exited;

        /// <summary>The add-in's class in the assembly, found as CreateObject finds it: by its ProgId, or its full name.</summary>
        public static Type FindAddin(string assemblyPath, string progId)
        {
            Type[] types;
            try
            {
                types = Assembly.LoadFrom(assemblyPath).GetTypes();
            }
            catch (ReflectionTypeLoadException e)
            {
                types = e.Types.Where(t => t != null).ToArray();
            }
            return types.FirstOrDefault(t => typeof(ADXAddinModule).IsAssignableFrom(t)
                    && (t.GetCustomAttribute<ProgIdAttribute>()?.Value == progId || t.FullName == progId))
                ?? throw new TypeLoadException($"No add-in with ProgId {progId} in {assemblyPath}");
        }

        /// <summary>Loads the add-in on Outlook's UI thread and raises the start events there.</summary>
        public void Start(Type addinType)
        {
            // The add-in's folder is the base its own assemblies are found in, whatever version it names, as in
            // the domain Add-in Express loads an add-in into under Mono.
            var folder = Path.GetDirectoryName(addinType.Assembly.Location);
            AppDomain.CurrentDomain.AssemblyResolve += (sender, e) =>
            {
                var name = new AssemblyName(e.Name).Name;
                var path = Path.Combine(folder, name + ".dll");
                return AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == name)
                    ?? (File.Exists(path) ? Assembly.LoadFrom(path) : null);
            };
            try
            {
                UI().Invoke(new Action(() => Load(addinType)));
            }
            catch (Exception ex)
            {
                Closed = true;
                throw new InvalidOperationException("Outlook could not start the add-in: " + ex.GetBaseException().Message, ex);
            }
        }

        /// <summary>Runs one typed command on Outlook's UI thread ("wait" waits on the caller's thread while the UI runs).</summary>
        public void Execute(string line)
        {
            var words = line.Trim().Split(new[] { ' ' }, 2);
            var command = words[0].ToLowerInvariant();
            var rest = words.Length > 1 ? words[1].Trim() : "";
            if (command.Length == 0 || Closed)
            {
                return;
            }
            if (command == "wait")
            {
                Thread.Sleep(TimeSpan.FromSeconds(double.Parse(rest, CultureInfo.InvariantCulture)));
                return;
            }
            if (command == "quit")
            {
                Quit();
                return;
            }
            _ui.Invoke(new Action(() =>
            {
                try
                {
                    Run(command, rest);
                }
                catch (Exception ex)
                {
                    _out.WriteLine($"error: {ex.Message}");
                }
                if (_quitRequested)
                {
                    Shutdown();
                }
            }));
        }

        /// <summary>Closes Outlook: Quit, then AddinBeginShutdown.</summary>
        public void Quit()
        {
            if (!Closed && _ui != null)
            {
                _ui.Invoke(new Action(Shutdown));
            }
        }

        /// <summary>
        /// Outlook's UI thread: an STA thread running a WinForms message loop. There is one for the process, as
        /// Mono's WinForms posts every WindowsFormsSynchronizationContext to the thread that made the first.
        /// </summary>
        private static Control UI()
        {
            lock (typeof(OutlookRunner))
            {
                if (_ui == null)
                {
                    Exception error = null;
                    var ready = new ManualResetEventSlim();
                    var thread = new Thread(() =>
                    {
                        try
                        {
                            SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
                            var ui = new Control();
                            ui.CreateControl();
                            _ui = ui;
                        }
                        catch (Exception ex)
                        {
                            error = ex;
                        }
                        ready.Set();
                        if (error == null)
                        {
                            Application.Run();
                        }
                    }) { IsBackground = true };
                    thread.SetApartmentState(ApartmentState.STA);
                    thread.Start();
                    ready.Wait();
                    if (error != null)
                    {
                        throw error;
                    }
                }
                return _ui;
            }
        }

        private void Load(Type addinType)
        {
            Profile = new MapiProfile("Outlook");
            _store = new RDOExchangeMailboxStore(_user);
            Profile.Stores.Add(_store);
            Profile.CurrentUser = new RDOAddressEntry(_user.Split('@')[0], _user, "EX");
            Profile.AddressBook.GAL.AddressEntries.Add(Profile.CurrentUser);
            // The organisation's users and distribution lists, as the directory holds them (GAL_LDIF: an LDIF file).
            if (!string.IsNullOrEmpty(Environment.GetEnvironmentVariable("GAL_LDIF")))
            {
                GlobalAddressList.Load(Profile.AddressBook.GAL, Environment.GetEnvironmentVariable("GAL_LDIF"));
            }
            Profile.Accounts.Add(new RDOExchangeAccount(_user, _store) { CurrentUser = Profile.CurrentUser });
            OutlookApp = new Outlook.Application(Profile);
            OutlookApp.Quitting += () =>
            {
                _quitRequested = true;
                _ui.BeginInvoke(new Action(Shutdown));
            };
            Watch(_store.IPMRootFolder);
            _explorer = new Outlook.Explorer(OutlookApp.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox));
            OutlookApp.Activate(_explorer);

            Addin = (ADXAddinModule)Activator.CreateInstance(addinType);
            Addin.HostApplication = OutlookApp;
            Addin.HostVersion = OutlookApp.Version;
            Addin.HostBitness = IntPtr.Size * 8;
            OutlookApp.COMAddIns.Add(new COMAddIn
            {
                ProgId = addinType.GetCustomAttribute<ProgIdAttribute>()?.Value ?? addinType.FullName,
                Description = Addin.Description,
                Guid = addinType.GUID.ToString("B").ToUpperInvariant(),
                Connect = true,
            });
            FindComponents();

            Raise("AddinInitialize", Addin.RaiseAddinInitialize);
            foreach (var ribbon in Ribbons)
            {
                Raise("OnRibbonBeforeLoad " + ribbon.Key, () => Addin.RaiseRibbonBeforeLoad(ribbon.Key, RibbonXml(ribbon.Value)));
            }
            foreach (var ribbon in Ribbons)
            {
                Raise("OnRibbonBeforeCreate " + ribbon.Key, () => Addin.RaiseRibbonBeforeCreate(ribbon.Key));
            }
            Raise("AddinStartupComplete", Addin.RaiseAddinStartupComplete);
            Raise("Startup", _events.RaiseStartup);
            Raise("ExplorerActivate", () => _events.RaiseExplorerActivate(_explorer));
            _out.WriteLine($"Outlook started for {_user} with {addinType.FullName}; ribbon controls: "
                + string.Join(", ", _controls.Where(c => c.Key != c.Value.Id && !(c.Value is ADXRibbonTab || c.Value is ADXRibbonGroup || c.Value is ADXBackstageView)).Select(c => c.Key)));
        }

        private void Shutdown()
        {
            if (Closed)
            {
                return;
            }
            Closed = true;
            Raise("Quit", _events.RaiseQuit);
            Raise("AddinBeginShutdown", Addin.RaiseAddinBeginShutdown);
            Exited?.Invoke();
        }

        /// <summary>The add-in's event component and ribbon controls, as its designer code made them.</summary>
        private void FindComponents()
        {
            for (var type = Addin.GetType(); type != null && type != typeof(ADXAddinModule); type = type.BaseType)
            {
                foreach (var field in type.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                {
                    var value = field.GetValue(Addin);
                    if (value is ADXOutlookAppEvents events)
                    {
                        _events = events;
                    }
                    if (value is ADXRibbonComponent control)
                    {
                        _controls[field.Name.TrimStart('_')] = control;
                        _controls[control.Id ?? field.Name] = control;
                    }
                }
            }
            _events = _events ?? new ADXOutlookAppEvents(null);
            foreach (var control in _controls.Values)
            {
                foreach (var child in control.Controls.OfType<ADXRibbonComponent>())
                {
                    _parents[child] = control;
                }
            }
        }

        /// <summary>The ribbon XML Add-in Express hands Office for one ribbon: a line per tab, group and control.</summary>
        private string RibbonXml(ADXRibbons ribbon)
        {
            // Each control carries only its id or idMso and a getVisible callback, and any control
            // that is not a tab, group or check box is written as a button, while the XML that
            // Add-in Express builds also holds labels and the callbacks Office uses to act on
            // controls. A tab is kept when its Ribbons flags share a bit with the ribbon, so a tab
            // flagged for both the explorer and the read ribbons appears in both XMLs.
            var lines = new List<string> { "<customUI xmlns=\"http://schemas.microsoft.com/office/2009/07/customui\">", "<ribbon>", "<tabs>" };
            foreach (var tab in _controls.Values.Distinct().OfType<ADXRibbonTab>().Where(t => (t.Ribbons & ribbon) != 0))
            {
                AddXml(lines, tab);
            }
            lines.AddRange(new[] { "</tabs>", "</ribbon>", "</customUI>" });
            return string.Join(Environment.NewLine, lines);
        }

        private static void AddXml(List<string> lines, ADXRibbonComponent control)
        {
            var tag = control is ADXRibbonTab ? "tab" : control is ADXRibbonGroup ? "group" : control is ADXRibbonCheckBox ? "checkBox" : "button";
            var id = string.IsNullOrEmpty(control.IdMso) ? $"id=\"{control.Id}\"" : $"idMso=\"{control.IdMso}\"";
            var children = control.Controls.OfType<ADXRibbonComponent>().ToList();
            lines.Add($"<{tag} {id} getVisible=\"getVisible_Callback\"{(children.Count == 0 ? " /" : "")}>");
            children.ForEach(c => AddXml(lines, c));
            if (children.Count > 0)
            {
                lines.Add($"</{tag}>");
            }
        }

        /// <summary>Raises a host event as Add-in Express does: an exception of a handler goes to the add-in's OnError.</summary>
        private void Raise(string name, Action raise)
        {
            _out.WriteLine("event " + name);
            try
            {
                raise();
            }
            catch (Exception ex)
            {
                var handled = Addin.RaiseError(ex);
                _out.WriteLine($"error in {name}: {ex.GetBaseException().Message}{(handled ? " (handled by the add-in)" : "")}");
            }
        }

        private void Run(string command, string rest)
        {
            switch (command)
            {
                case "send":
                    if (rest.Length > 0)
                    {
                        Compose(Fields(rest));
                    }
                    Send();
                    break;
                case "receive":
                    Receive(Fields(rest));
                    break;
                case "select":
                    Select(rest);
                    break;
                case "open":
                    var item = Item(rest, out var folder);
                    Show(new Outlook.Inspector(item), folder.Name);
                    break;
                case "reply":
                case "replyall":
                case "forward":
                    Respond(command, Fields(rest));
                    break;
                case "delete":
                    Delete(rest);
                    break;
                case "click":
                    Click(rest);
                    break;
                case "offline":
                case "online":
                    Profile.ExchangeConnectionMode = command == "offline" ? rdoExchangeConnectionMode.olCachedOffline : rdoExchangeConnectionMode.olCachedConnectedFull;
                    _out.WriteLine(command == "offline" ? "working offline" : "online");
                    if (command == "online")
                    {
                        OutlookApp.Session.SendAndReceive(false);
                    }
                    break;
                case "list":
                    var listed = Folder(rest);
                    _out.WriteLine($"{listed.Name}: {listed.Items.Count} item(s)");
                    for (var i = 1; i <= listed.Items.Count; i++)
                    {
                        _out.WriteLine($"  {i}. {Describe(listed.Items[i])}");
                    }
                    break;
                default:
                    _out.WriteLine("commands: " + Commands);
                    break;
            }
        }

        /// <summary>A new mail in Drafts (to | subject | body [| attachment file]), opened in a compose inspector, where the file is attached (AttachmentAdd).</summary>
        private void Compose(string[] fields)
        {
            var draft = _store.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts).Items.Add("IPM.Note");
            foreach (var to in fields[0].Split(';'))
            {
                draft.Recipients.Add(to.Trim());
            }
            draft.Subject = fields.ElementAtOrDefault(1) ?? "";
            draft.Body = fields.ElementAtOrDefault(2) ?? "";
            draft.Save();
            var inspector = new Outlook.Inspector(OutlookApp.Session.GetItemFromID(draft.EntryID));
            Show(inspector, "Drafts");
            if (fields.Length > 3)
            {
                ((Outlook.MailItem)inspector.CurrentItem).Attachments.Add(Path.GetFullPath(fields[3]));
            }
        }

        /// <summary>Sends the item of the active inspector: its Send event, then ItemSend; unless cancelled it goes (to the Outbox while offline).</summary>
        private void Send()
        {
            var inspector = OutlookApp.ActiveInspector() ?? throw new InvalidOperationException("no compose window is open");
            var item = (Outlook.MailItem)inspector.CurrentItem;
            if (item.Sent)
            {
                throw new InvalidOperationException("the open item is not a draft");
            }
            var e = new ADXCancelEventArgs();
            foreach (var sink in ADXOutlookItemEvents.SinksOf(item))
            {
                sink.ProcessSend(e);
            }
            var cancelled = e.Cancel;
            if (!cancelled)
            {
                Raise("ItemSend", () => cancelled = _events.RaiseItemSend(item));
            }
            if (cancelled)
            {
                _out.WriteLine("send cancelled: " + Describe(item));
                return;
            }
            if (item.SendUsingAccount == null)
            {
                item.SendUsingAccount = OutlookApp.Session.Accounts[1];
            }
            if (Profile.Offline)
            {
                item.Save();
                item.Move(OutlookApp.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderOutbox));
            }
            else
            {
                item.Send();
            }
            inspector.Close(Outlook.OlInspectorClose.olDiscard);
        }

        /// <summary>
        /// A mail delivered to the Inbox (from | subject | body) as a mail server hands it over: with its Internet
        /// Message-ID and the transport headers it came with. ItemAdd there, then NewMailEx.
        /// </summary>
        private void Receive(string[] fields)
        {
            var inbox = _store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox);
            var mail = inbox.Items.Add("IPM.Note");
            mail.Sender = new RDOAddressEntry(fields[0].Split('@')[0], fields[0]);
            mail.Recipients.Add(_user);
            mail.Subject = fields.ElementAtOrDefault(1) ?? "";
            mail.Body = fields.ElementAtOrDefault(2) ?? "";
            mail.SentOn = mail.ReceivedTime = DateTime.UtcNow;
            mail.Sent = true;
            mail.ReceivedByName = Profile.CurrentUser.Name;
            var senderDomain = fields[0].Substring(fields[0].LastIndexOf('@') + 1);
            var messageId = $"<{Guid.NewGuid():N}@{senderDomain}>";
            var date = mail.SentOn.ToString("r", CultureInfo.InvariantCulture);
            mail.Fields["http://schemas.microsoft.com/mapi/proptag/0x1035001F"] = messageId;
            // The transport headers are one fixed set: a single Received line built from the
            // sender's and the user's domains and a text/plain body type, whatever the body holds,
            // not the chain that real SMTP hops would leave.
            mail.Fields["http://schemas.microsoft.com/mapi/proptag/0x007D001F"] = string.Concat(
                $"Received: from mail.{senderDomain} by mail.{_user.Substring(_user.LastIndexOf('@') + 1)} with ESMTP; {date}\r\n",
                $"Return-Path: <{fields[0]}>\r\n",
                $"Message-ID: {messageId}\r\n",
                $"Date: {date}\r\n",
                $"From: {mail.Sender.Name} <{fields[0]}>\r\n",
                $"To: <{_user}>\r\n",
                $"Subject: {mail.Subject}\r\n",
                "MIME-Version: 1.0\r\n",
                "Content-Type: text/plain; charset=\"utf-8\"\r\n\r\n");
            mail.Save();
            inbox.RaiseMessageAdded(mail);
            // NewMailEx is raised once for each delivered message with a single EntryID; Outlook
            // may pass several comma-separated EntryIDs in one call.
            Raise("NewMailEx", () => _events.RaiseNewMailEx(mail.EntryID));
        }

        private void Select(string arg)
        {
            var item = Item(arg, out var folder);
            if (OutlookApp.ActiveWindow() != _explorer)
            {
                OutlookApp.Activate(_explorer);
                Raise("ExplorerActivate", () => _events.RaiseExplorerActivate(_explorer));
            }
            if (_explorer.CurrentFolder.EntryID != folder.EntryID)
            {
                _explorer.CurrentFolder = OutlookApp.Session.GetFolderFromID(folder.EntryID);
                Raise("ExplorerFolderSwitch", () => _events.RaiseExplorerFolderSwitch(_explorer));
            }
            _explorer.ClearSelection();
            _explorer.Selection.Add(item);
            Raise("ExplorerSelectionChange", () => _events.RaiseExplorerSelectionChange(_explorer));
            _out.WriteLine("selected " + Describe(item));
        }

        /// <summary>Opens an inspector on the item and activates it; closing it raises InspectorClose.</summary>
        private void Show(Outlook.Inspector inspector, string folderName)
        {
            inspector.Closed += closed =>
            {
                OutlookApp.Close(closed);
                Raise("InspectorClose", () => _events.RaiseInspectorClose(closed, folderName));
            };
            OutlookApp.Activate(inspector);
            Raise("InspectorActivate", () => _events.RaiseInspectorActivate(inspector, folderName));
            _out.WriteLine("opened " + Describe(inspector.CurrentItem));
        }

        /// <summary>Reply, reply all or forward ([folder n] | [to]): the response opens in a compose inspector unless the add-in cancelled it.</summary>
        private void Respond(string kind, string[] fields)
        {
            var item = (Outlook.MailItem)Item(fields[0], out _);
            var response = kind == "reply" ? item.Reply() : kind == "replyall" ? item.ReplyAll() : item.Forward();
            if (response == null)
            {
                _out.WriteLine(kind + " cancelled by the add-in");
                return;
            }
            if (fields.Length > 1)
            {
                response.Recipients.Add(fields[1]);
            }
            Show(new Outlook.Inspector(response), "Drafts");
        }

        private void Delete(string arg)
        {
            var item = Item(arg, out var folder);
            var entryID = (string)((dynamic)item).EntryID;
            ((dynamic)item).Delete();
            if (Enumerable.Range(1, folder.Items.Count).Any(i => folder.Items[i].EntryID == entryID))
            {
                _out.WriteLine("delete cancelled by the add-in");
            }
        }

        /// <summary>Clicks a control of the current window's ribbon, if Office would show it there (asking the add-in's getVisible/getEnabled).</summary>
        private void Click(string id)
        {
            if (!_controls.TryGetValue(id, out var control))
            {
                throw new ArgumentException("no ribbon control " + id);
            }
            var window = OutlookApp.ActiveWindow();
            var ribbon = window is Outlook.Inspector inspector
                ? ((dynamic)inspector.CurrentItem).Sent ? ADXRibbons.msrOutlookMailRead : ADXRibbons.msrOutlookMailCompose
                : ADXRibbons.msrOutlookExplorer;
            if ((control.Ribbons & ribbon) == 0)
            {
                _out.WriteLine($"{id} is not on the {ribbon} ribbon of the current window");
                return;
            }
            for (var c = control; c != null; c = _parents.TryGetValue(c, out var parent) ? parent : null)
            {
                // Office asks getVisible and getEnabled when it draws or invalidates the ribbon;
                // here both are asked at click time, for the control and then each ancestor found
                // through _parents, and a false answer from any of them stops the click.
                if (Equals(c.RaisePropertyChanging(ADXRibbonControlPropertyType.ADXRibbonControlPropertyType_Visible, c.Visible, window), false)
                    || Equals(c.RaisePropertyChanging(ADXRibbonControlPropertyType.ADXRibbonControlPropertyType_Enabled, c.Enabled, window), false))
                {
                    _out.WriteLine($"{id} is hidden or disabled in the current window");
                    return;
                }
            }
            _parents.TryGetValue(control, out var view);
            switch (control)
            {
                case ADXRibbonButton button:
                    Raise("OnClick " + id, () => button.PerformClick(window));
                    break;
                case ADXRibbonCheckBox box:
                    Raise("OnClick " + id, () => box.PerformClick(window));
                    _out.WriteLine($"{id} pressed: {box.Pressed}");
                    break;
                case ADXBackstageFastCommandButton command:
                    (view as ADXBackstageView)?.RaiseOnShow(window);
                    Raise("OnClick " + id, () => command.PerformClick(window));
                    if (!_quitRequested)
                    {
                        (view as ADXBackstageView)?.RaiseOnHide(window);
                    }
                    break;
                default:
                    _out.WriteLine(id + " is not clickable");
                    break;
            }
        }

        /// <summary>A default folder (or other top folder) by a prefix of its name without spaces: inbox, sent, deleted, drafts, outbox.</summary>
        private RDOFolder Folder(string name)
        {
            var root = _store.IPMRootFolder;
            for (var i = 1; i <= root.Folders.Count; i++)
            {
                if (name.Length > 0 && root.Folders[i].Name.Replace(" ", "").StartsWith(name.Replace(" ", ""), StringComparison.OrdinalIgnoreCase))
                {
                    return root.Folders[i];
                }
            }
            throw new ArgumentException("no folder " + name);
        }

        /// <summary>The n-th item of a folder ("inbox 2"): the object already selected or open for it, as Outlook gives, else a new one.</summary>
        private object Item(string arg, out RDOFolder folder)
        {
            var words = arg.Trim().Split(' ');
            folder = Folder(string.Join(" ", words.Take(words.Length - 1)));
            var entryID = folder.Items[int.Parse(words.Last())].EntryID;
            return _explorer.Selection.Cast<object>().Concat(OutlookApp.Inspectors.Cast<Outlook.Inspector>().Select(i => i.CurrentItem))
                    .FirstOrDefault(i => (string)((dynamic)i).EntryID == entryID)
                ?? OutlookApp.Session.GetItemFromID(entryID);
        }

        private static string[] Fields(string arg) => arg.Split('|').Select(f => f.Trim()).ToArray();

        private string Describe(object item)
        {
            try
            {
                return Describe(_store.GetMessageFromID((string)((dynamic)item).EntryID));
            }
            catch (COMException)
            {
                return "(an item no longer in the store)";
            }
        }

        private static string Describe(RDOMail mail)
        {
            var to = string.Join("; ", Enumerable.Range(1, mail.Recipients.Count).Select(i => mail.Recipients[i].AddressEntry?.SMTPAddress ?? mail.Recipients[i].Address));
            var properties = string.Join(", ", mail.UserProperties.Cast<RDOUserProperty>().Select(p => $"{p.Name}={p.Value}"));
            return $"\"{mail.Subject}\" from {mail.Sender?.SMTPAddress} to {to}"
                + (mail.Attachments.Count > 0 ? $", {mail.Attachments.Count} attachment(s)" : "")
                + (properties.Length > 0 ? $" [{properties}]" : "");
        }

        /// <summary>
        /// Prints every message that comes into or leaves the store's folders, also those made later (one that leaves as
        /// sent, with its recipients, also when it is deleted after submit).
        /// </summary>
        private void Watch(RDOFolder folder)
        {
            folder.MessageAdded += mail => _out.WriteLine($"+ {folder.Name}: {Describe(mail)}");
            folder.MessageRemoved += mail => _out.WriteLine($"- {folder.Name}: " + (mail.Submitted ? "sent " + Describe(mail) : $"\"{mail.Subject}\""));
            folder.Folders.FolderAdded += Watch;
            for (var i = 1; i <= folder.Folders.Count; i++)
            {
                Watch(folder.Folders[i]);
            }
        }
    }
}
