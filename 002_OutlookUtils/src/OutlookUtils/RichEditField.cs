/*
 * Wraps the RichEdit window of an Outlook message field. It caches the field's screen rectangle,
 * its accessible name, its caption text and the text typed after the last embedded object. Reading
 * and editing go through EM_GETOLEINTERFACE to get IRichEditOle and ITextDocument, and then use an
 * ITextRange. GetLastText records lastIndex, where the trailing typed text starts, and
 * DeleteLastText uses it to remove that text. AddRecipient calls DeleteLastText and then adds the
 * address to the Recipients of the Outlook item whose window contains this field.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Drawing;
using System.Windows.Automation;
using System.Reflection;
using Common.API;
using Common.API.RichEdit;
using OutlookUtils.Util;
using RichEdit = Common.API.RichEdit;

namespace OutlookUtils
{
    /// <summary>
    /// Класс для аксессас доступа к RichEdit объекту поля писма Outlook. Существует для сокращения информации о полях письма.
    /// </summary>
    public class RichEditField
    {
        #region FIELDS               
        /// <summary>
        /// Window handle given to the constructor; every Win32, UI Automation and OLE call in the
        /// class targets it.
        /// </summary>
        IntPtr handle = IntPtr.Zero;
        /// <summary>
        /// Screen rectangle cached by Bounds; it stays unset until the first read.
        /// </summary>
        Rectangle bounds;
        string name;
        /// <summary>
        /// Cached window caption; it is re-read only while null or empty.
        /// </summary>
        string content;
        /// <summary>
        /// Cached result of GetLastText; it is not copied by Copy, so a copy recomputes it when
        /// first read.
        /// </summary>
        string contentEx;
        /// <summary>
        /// Host major version; AddRecipient looks for an inline response only when it is 15 or
        /// higher.
        /// </summary>
        int hostVersion;
        /// <summary>
        /// Character position where the text for DeleteLastText starts; -1 means unknown, so
        /// DeleteLastText searches for the last object marker instead.
        /// </summary>
        int lastIndex = -1;
        #endregion

        #region NESTED
        #endregion

        #region EVENTS
        #endregion

        #region PROPERTIES
        /// <summary>
        /// Возвращает хэнд окна в котором размещен RichEdit контрол поля
        /// </summary>
        public IntPtr Handle
        {
            get
            {
                return handle;
            }
        } 
        
        /// <summary>
        /// Возвращает прямоугольник занимаемый полем
        /// </summary>
        public Rectangle Bounds
        {
            get
            {
                // A rectangle that is still empty, for example a zero-size window, is fetched
                // again on every read.
                if (bounds.IsEmpty)
                {
                    WinAPI.RECT rect;
                    WinAPI.GetWindowRect(handle, out rect);
                    // GetWindowRect gives screen edges; FromLTRB turns left 10, top 20, right 110,
                    // bottom 50 into a rectangle 100 wide and 30 high.
                    bounds = Rectangle.FromLTRB(rect.Left, rect.Top, rect.Right, rect.Bottom);
                }

                return bounds;
            }
        }

        /// <summary>
        /// Возвращает имя поля списка
        /// </summary>
        public string Name
        {
            get
            {
                // A null or empty name is looked up again on each read, so a failed lookup is
                // retried later.
                if (String.IsNullOrEmpty(name))
                {
                    AutomationElement element = AutomationElement.FromHandle(handle);

                    if(element != null)
                    {
                        name = element.GetCurrentPropertyValue(AutomationProperty.LookupById(30005)).ToString();
                    }

                    if (!string.IsNullOrEmpty(name))
                    {
                        // Trailing colons are removed so a label such as "To:" becomes "To", which
                        // GetRecipientType can then match.
                        name = name.TrimEnd(':');
                    }

                }

                return name;
            }
        }

        /// <summary>
        /// Возвращает простой текст сообщения в поле. При использовании функции для поля Ответить: получаем тему сообщения,
        /// если ответ производится на цепочку писем.
        /// </summary>
        public string Content
        {
            get
            {
                if (string.IsNullOrEmpty(content))
                {
                    // Reloading the caption makes any earlier GetLastText position stale, so
                    // lastIndex is reset to unknown.
                    lastIndex = -1;
                    content = WinAPI.GetWindowCaption(handle);
                }

                // Only the returned value is trimmed; the cache keeps the leading whitespace.
                return content.TrimStart();
            }
        }

        /// <summary>
        /// Возвращает только текст введенный пользователем. При использовании функции для поля Ответить: 
        /// тема письма тоже будет включина в результат, если ответ производится на цепочку из писем.
        /// </summary>
        public string ContentEx
        {
            get
            {
                if (string.IsNullOrEmpty(contentEx))
                {
                    // GetLastText also sets lastIndex, so reading ContentEx decides what
                    // DeleteLastText will remove.
                    contentEx = GetLastText();
                }

                return contentEx.TrimStart();
            }
        }                
        #endregion

        #region C_TOR
        /// <summary>
        /// The version is the host's major version number, checked against 15 in AddRecipient.
        /// </summary>
        internal RichEditField(IntPtr reHandle, int version)
        {
            handle = reHandle;
            hostVersion = version;

        }

        /// <summary>
        /// Used only by Copy, which fills the fields directly.
        /// </summary>
        private RichEditField()
        {
        }
        #endregion

        #region METHODS
        /// <summary>
        /// Создает копию информации о RichEdit левого поля Outlook 
        /// </summary>
        /// <returns>Создает копию информации о RichEdit левого поля Outlook </returns>
        public RichEditField Copy()
        {
            RichEditField result = new RichEditField();
            result.handle = Handle;
            // Bounds, Name and Content are read through their properties, so any value not loaded
            // yet is fetched before it is copied.
            result.bounds = Bounds;
            result.name = Name;
            result.content = Content;
            result.hostVersion = hostVersion;
            // lastIndex is copied after Content, so it is -1 when reading Content had to reload
            // the caption.
            result.lastIndex = lastIndex;

            return result;
        }

        /// <summary>
        /// Устанавливает простой текст в RichEdit поля
        /// </summary>
        /// <param name="text">Устанавливаемый текст</param>
        public void SetText(string text)
        {
            IntPtr appIUnknownPtr = IntPtr.Zero;
            // Pointer-sized buffer into which EM_GETOLEINTERFACE writes the IRichEditOle pointer;
            // it is freed at the end whatever the outcome.
            appIUnknownPtr = Marshal.AllocHGlobal(IntPtr.Size);
            // A nonzero result means the interface pointer was written into the buffer.
            if (Extensions.Send(RichEdit.Messages.EM_GETOLEINTERFACE, Handle, IntPtr.Zero, appIUnknownPtr) != 0)
            {
                // Reads the raw interface pointer from the buffer and wraps it in a runtime
                // callable wrapper.
                IRichEditOle richEdit = (IRichEditOle)Marshal.GetObjectForIUnknown(Marshal.ReadIntPtr(appIUnknownPtr));

                if (richEdit != null)
                {
                    // The as cast queries the same object for the Text Object Model document
                    // interface; null means it is not supported.
                    ITextDocument document = richEdit as ITextDocument;

                    if (document != null)
                    {
                        // Go To the End
                        ITextRange range = document.Range(32767, 32767);
                        
                        if (range != null)
                        {
                            // Replaces the empty range with the text, which inserts it at that
                            // point.
                            range.SetText(text);
                            // Collapses the range to just after the inserted text, so Select
                            // places the caret there instead of highlighting the text.
                            range.SetStart(range.GetEnd());
                            range.Select();

                            // The COM wrappers are released from the innermost out: range, then
                            // document, then the RichEdit object.
                            Marshal.ReleaseComObject(range);
                        }

                        Marshal.ReleaseComObject(document);
                    }

                    Marshal.ReleaseComObject(richEdit);
                }
            }

            Marshal.FreeHGlobal(appIUnknownPtr);
        }

        private string GetLastText()
        {
            string result = string.Empty;
            IntPtr appIUnknownPtr = IntPtr.Zero;
            // 0 means the whole text counts as typed text until an object marker is found.
            lastIndex = 0;
            appIUnknownPtr = Marshal.AllocHGlobal(IntPtr.Size);

            if (Extensions.Send(RichEdit.Messages.EM_GETOLEINTERFACE, Handle, IntPtr.Zero, appIUnknownPtr) != 0)
            {
                IRichEditOle richEdit = (IRichEditOle)Marshal.GetObjectForIUnknown(Marshal.ReadIntPtr(appIUnknownPtr));

                if (richEdit != null)
                {
                    ITextDocument document = richEdit as ITextDocument;

                    if (document != null)
                    {
                        // Only the first 32767 characters are read; anything past that is ignored.
                        ITextRange range = document.Range(0, 32767);

                        if (range != null)
                        {
                            string text = range.GetText();

                            if (!string.IsNullOrEmpty(text))
                            {
                                char char0 = '\0';
                                
                                for (int i = text.Length - 1; i >= 0; i--)
                                {
                                    char0 = text[i];

                                    if (char0 == '\uFFFC')
                                    {
                                        lastIndex = i + 1;
                                        // The last embedded object is taken to be the one at this
                                        // marker.
                                        int count = richEdit.GetObjectCount();
                                        
                                        if(count > 0)
                                        {
                                            GetObject(richEdit, count - 1, (obj)=>
                                                { 
                                                    // An object whose Resolved is false still counts as
                                                    // typed input: its Name is prepended and lastIndex
                                                    // moves back onto the marker, so DeleteLastText also
                                                    // removes the object.
                                                    if (!obj.Resolved)
                                                    {
                                                        result = obj.Name + result;
                                                        lastIndex = i;
                                                    }
                                                });
                                        }

                                        // Stops at the last marker, so only the text after it is
                                        // returned.
                                        break;
                                    }

                                    result = char0 + result;
                                }
                            }

                            Marshal.ReleaseComObject(range);
                        }

                        Marshal.ReleaseComObject(document);
                    }

                    Marshal.ReleaseComObject(richEdit);
                }
            }

            Marshal.FreeHGlobal(appIUnknownPtr);
            return result;
        }

        /// <summary>
        /// Fetches the embedded object at the given index and passes it to the action through late
        /// binding.
        /// </summary>
        private void GetObject(IRichEditOle richEdit, int index, Action<dynamic> action)
        {
            var reObject = new REOBJECT();
            // The structure size must be set before the call.
            reObject.cbStruct = (uint)Marshal.SizeOf(reObject);

            // REO_GETOBJ_POLEOBJ asks for the poleobj member to be filled with the object's
            // interface.
            richEdit.GetObject(index, ref reObject, ObjectOptions.REO_GETOBJ_POLEOBJ);
            // Held as dynamic, so members such as Resolved and Name are bound only when the action
            // runs.
            dynamic reole = reObject.poleobj;

            if (reole != null)
            {
                // Exceptions from the action are discarded. A missing member or COM failure leaves
                // the caller's result as it was, and the object is still released.
                try
                {
                    if (action != null)
                    {
                        action(reole);
                    }
                }
                catch (Exception)
                {

                }

                Marshal.ReleaseComObject(reole);
            }
        }

        private void DeleteLastText()
        {
            IntPtr appIUnknownPtr = IntPtr.Zero;
            appIUnknownPtr = Marshal.AllocHGlobal(IntPtr.Size);

            if (Extensions.Send(RichEdit.Messages.EM_GETOLEINTERFACE, Handle, IntPtr.Zero, appIUnknownPtr) != 0)
            {
                IRichEditOle richEdit = (IRichEditOle)Marshal.GetObjectForIUnknown(Marshal.ReadIntPtr(appIUnknownPtr));

                if (richEdit != null)
                {
                    ITextDocument document = richEdit as ITextDocument;

                    if (document != null)
                    {
                        // The range starts covering characters 0 to 32767, and its start is then
                        // moved forward.
                        ITextRange range = document.Range(0, 32767);

                        if (range != null)
                        {
                            // A negative lastIndex means Content was read last, or ContentEx not
                            // at all. In that case the delete start is recomputed from the last
                            // marker, or left at 0 if there is none.
                            if (lastIndex < 0)
                            {
                                string text = range.GetText();
                                int index = text.LastIndexOf('\uFFFC');

                                if (index >= 0)
                                {
                                    range.SetStart(index + 1);
                                }
                            }
                            else
                            {
                                range.SetStart(lastIndex);
                            }

                            // Unit 1 is a character and a count of 0 deletes the whole range, from
                            // the chosen start to the end.
                            range.Delete(1, 0);

                            Marshal.ReleaseComObject(range);
                        }

                        Marshal.ReleaseComObject(document);
                    }

                    Marshal.ReleaseComObject(richEdit);
                }
            }

            Marshal.FreeHGlobal(appIUnknownPtr);
        }

        /// <summary>
        /// Добавляет адрес получателя в список контактов
        /// </summary>
        /// <param name="fullName">Имя получателя</param>
        /// <param name="email">Адрес почты</param>
        public void AddRecipient(object outlookApp, string fullName, string email)
        {
            object currentItem = null;

            // An empty address returns before the field's text is touched.
            if (string.IsNullOrEmpty(email))
            {
                return;
            }

            // The typed text is removed before the item is looked up, so it is gone even when no
            // matching item is found.
            DeleteLastText();

            // The root window of the field is used to tell which Outlook window holds this field.
            IntPtr window = WinAPI.GetAncestor(Handle, WinAPI.GetAncestorFlags.GetRoot);
            
            // From version 15, a reply typed inline in the main window is checked first.
            if (hostVersion >= 15)
            {
                //Microsoft Outlook 15.0 Object Library
                object explorer = outlookApp.GetType().InvokeMember("ActiveExplorer", BindingFlags.InvokeMethod, null, outlookApp, new object[] { });

                if (explorer != null)
                {
                    // The inline response is used only when the explorer's window is the field's
                    // root window.
                    if (WinAPI.GetOLEWindow(explorer) == window)
                    {
                        currentItem = explorer.GetType().InvokeMember("ActiveInlineResponse", BindingFlags.GetProperty, null, explorer, new object[] { });
                    }

                    Marshal.ReleaseComObject(explorer);
                }
            }

            // Falls back to the active inspector when there is no matching inline response.
            if (currentItem == null)
            {
                object inspector = outlookApp.GetType().InvokeMember("ActiveInspector", BindingFlags.InvokeMethod, null, outlookApp, new object[] { });

                if (inspector != null)
                {
                    if (WinAPI.GetOLEWindow(inspector) == window)
                    {
                        currentItem = inspector.GetType().InvokeMember("CurrentItem", BindingFlags.GetProperty, null, inspector, null);
                    }

                    Marshal.ReleaseComObject(inspector);
                }
            }

            if (currentItem != null)
            {
                object recipients = currentItem.GetType().InvokeMember("Recipients", BindingFlags.GetProperty, null, currentItem, new object[] { });

                if (recipients != null)
                {
                    string fullAddress = string.Empty;

                    if (!string.IsNullOrEmpty(fullName))
                    {
                        fullAddress = fullName + "<" + email + ">";
                    }
                    else
                    {                        
                        fullAddress = email;
                    }

                    object recipient = recipients.GetType().InvokeMember("Add", BindingFlags.InvokeMethod, null, recipients, new object[] { fullAddress });

                    if (recipient != null)
                    {
                        // The recipient type comes from the field label, and Resolve then checks
                        // the address against the address book.
                        recipient.GetType().InvokeMember("Type", BindingFlags.SetProperty, null, recipient, new object[] { GetRecipientType(Name) });
                        recipient.GetType().InvokeMember("Resolve", BindingFlags.InvokeMethod, null, recipient, new object[] { });
                        Marshal.ReleaseComObject(recipient);
                    }

                    Marshal.ReleaseComObject(recipients);
                }

                Marshal.ReleaseComObject(currentItem);
            }
        }

        /// <summary>
        /// Upper-cases the label and maps the English and Russian labels to Outlook's recipient
        /// types: 1 To, 2 Cc, 3 Bcc. For example "Cc" becomes "CC" and gives 2; any other label
        /// gives 0.
        /// </summary>
        private int GetRecipientType(string fieldName)
        {
            switch (fieldName.ToUpper())
            {
                case "TO":
                    return 1;
                case "КОМУ":
                    return 1;
                case "CC":
                    return 2;
                 case "КОПИЯ":
                    return 2;
                case "BCC":
                    return 3;
                case "СК":
                    return 3;
            }

            return 0;
        }
        #endregion
    }
}
