/*
 * Drives the program's forms through reflection and answers their modal dialogs from a WinForms
 * timer. A step registers an expectation with OnDialog or Answer before the action that opens the
 * dialog, then calls a handler and waits in Pump. Both DoEvents in Pump and a modal dialog's own
 * message loop let the timer tick, so Watch_Tick finds each new visible modal form and matches it
 * against the pending expectations. A matched dialog is answered later through BeginInvoke; an
 * unmatched one is cancelled and recorded. Report turns what is left over into the failure text.
 * All state is static and guarded by locking _expected.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;

namespace Security.Tests.Jobs
{
    /// <summary>
    /// Drives the program's forms as a user does, through their own handlers: calls a handler by name,
    /// pumps the UI thread until something happened, and answers the modal dialogs (message boxes
    /// included) that a handler opens, in the order they are expected. A dialog nobody expected is
    /// noted with its text, closed, and fails the job.
    /// </summary>
    internal static class Ui
    {
        private const BindingFlags Members = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

        private class Expectation
        {
            public Func<Form, bool> Match;
            public Action<Form> Answer;
        }

        /// <summary>
        /// _expected also serves as the lock for _unexpected.
        /// </summary>
        private static readonly List<Expectation> _expected = new List<Expectation>();
        private static readonly List<string> _unexpected = new List<string>();
        /// <summary>
        /// Holds forms already handled, so a dialog that is still open while its BeginInvoke answer
        /// waits is not matched again on the next tick; the set is never cleared.
        /// </summary>
        private static readonly HashSet<Form> _seen = new HashSet<Form>();
        /// <summary>
        /// Created once, on the thread of the first EnsureWatch call; a WinForms timer ticks only
        /// through that thread's message loop.
        /// </summary>
        private static System.Windows.Forms.Timer _watch;

        public static T Get<T>(object target, string name)
        {
            // Walks from the runtime type down through its base types with DeclaredOnly, because
            // private members of a base class are not returned when querying a derived type. At
            // each level a field wins over a property of the same name.
            for (Type type = target.GetType(); type != null; type = type.BaseType)
            {
                FieldInfo field = type.GetField(name, Members | BindingFlags.DeclaredOnly);
                if (field != null)
                    return (T)field.GetValue(target);
                PropertyInfo property = type.GetProperty(name, Members | BindingFlags.DeclaredOnly);
                if (property != null)
                    return (T)property.GetValue(target, null);
            }
            throw new MissingMemberException(target.GetType().Name, name);
        }

        public static void Set(object target, string name, object value)
        {
            for (Type type = target.GetType(); type != null; type = type.BaseType)
            {
                FieldInfo field = type.GetField(name, Members | BindingFlags.DeclaredOnly);
                if (field != null)
                {
                    field.SetValue(target, value);
                    return;
                }
                PropertyInfo property = type.GetProperty(name, Members | BindingFlags.DeclaredOnly);
                if (property != null)
                {
                    property.SetValue(target, value, null);
                    return;
                }
            }
            throw new MissingMemberException(target.GetType().Name, name);
        }

        /// <summary>
        /// Calls the named handler as its event would: (sender, e).
        /// </summary>
        public static void Click(object target, string handler, object sender = null, EventArgs e = null)
        {
            // Handlers get EventArgs.Empty rather than null when no args are given, while sender
            // stays null unless it is passed.
            Call(target, handler, sender, e ?? EventArgs.Empty);
        }

        public static object Call(object target, string method, params object[] args)
        {
            for (Type type = target.GetType(); type != null; type = type.BaseType)
            {
                foreach (MethodInfo info in type.GetMethods(Members | BindingFlags.DeclaredOnly))
                {
                    // Overloads are told apart only by parameter count. The first match wins,
                    // searching the most derived type first, and argument types are not checked
                    // before Invoke.
                    if (info.Name == method && info.GetParameters().Length == args.Length)
                    {
                        try
                        {
                            return info.Invoke(target, args);
                        }
                        catch (TargetInvocationException ex)
                        {
                            throw new InvalidOperationException(method + " failed: " + ex.InnerException.Message, ex.InnerException);
                        }
                    }
                }
            }
            throw new MissingMethodException(target.GetType().Name, method);
        }

        public static void Pump(Func<bool> done, string what, int timeoutMs = 30000)
        {
            EnsureWatch();
            DateTime until = DateTime.Now.AddMilliseconds(timeoutMs);
            // Each pass checks first for an unexpected dialog, then for the deadline, and only
            // then pumps, so a stray dialog fails the wait at once instead of after the 30-second
            // default.
            while (!done())
            {
                lock (_expected)
                    if (_unexpected.Count > 0)
                        throw new InvalidOperationException("While waiting for " + what + ": " + Report(null));
                if (DateTime.Now > until)
                    throw new TimeoutException("Waited in vain for " + what + ". " + Report(null));
                // DoEvents lets the watch timer and any queued BeginInvoke answers run on this
                // thread; the 20 ms sleep keeps the loop from spinning.
                Application.DoEvents();
                Thread.Sleep(20);
            }
        }

        /// <summary>
        /// The next modal dialog of type T gets this answer.
        /// </summary>
        public static void OnDialog<T>(Action<T> answer) where T : Form
        {
            Expect(f => f is T, f => answer((T)f));
        }

        /// <summary>
        /// The next message box with this caption is answered with result; its text goes to text.
        /// </summary>
        public static void Answer(string caption, DialogResult result, Action<string> text = null)
        {
            // Matched by the form's runtime type name and its caption. The text is read before
            // DialogResult is set, because setting it closes the modal box.
            Expect(f => f.GetType().Name == "MessageBoxForm" && f.Text == caption, f =>
            {
                if (text != null)
                    text(MessageText(f));
                f.DialogResult = result;
            });
        }

        /// <summary>
        /// Types the path into the file dialog's own box and presses its Open or Save button.
        /// </summary>
        public static void ChooseFile(FileDialog dialog, string path)
        {
            Get<ComboBox>(dialog, "fileNameComboBox").Text = path;
            Get<Button>(dialog, "openSaveButton").PerformClick();
        }

        private static void Expect(Func<Form, bool> match, Action<Form> answer)
        {
            EnsureWatch();
            lock (_expected)
                _expected.Add(new Expectation { Match = match, Answer = answer });
        }

        public static bool AllAnswered
        {
            get { lock (_expected) return _expected.Count == 0; }
        }

        /// <summary>
        /// The failure so far with the dialogs nobody expected, or null when there is none.
        /// </summary>
        public static string Report(string failure)
        {
            lock (_expected)
            {
                if (_unexpected.Count > 0)
                    failure = (failure == null ? "" : failure + "\n") + "Unexpected dialogs: " + string.Join(" | ", _unexpected);
                // Expected dialogs that never came are added only to a failure that already
                // exists. With no failure and no stray dialog the result is null even if
                // expectations remain; AllAnswered shows those.
                if (failure != null && _expected.Count > 0)
                    failure += "\n" + _expected.Count + " expected dialog(s) never came.";
                return failure;
            }
        }

        private static void EnsureWatch()
        {
            if (_watch != null)
                return;
            _watch = new System.Windows.Forms.Timer();
            _watch.Interval = 50;
            _watch.Tick += Watch_Tick;
            _watch.Start();
        }

        private static void Watch_Tick(object sender, EventArgs e)
        {
            var forms = new List<Form>();
            // Copied to a list first, so the loop does not walk Application.OpenForms itself while
            // forms open or close.
            foreach (Form form in Application.OpenForms)
                forms.Add(form);
            foreach (Form form in forms)
            {
                if (!form.Visible || !form.Modal || _seen.Contains(form))
                    continue;
                _seen.Add(form);
                Expectation found = null;
                lock (_expected)
                {
                    // Expectations are tried in the order they were added, and the first match is
                    // taken and removed. So two expectations waiting for the same dialog type are
                    // used up one per dialog.
                    foreach (Expectation expectation in _expected)
                    {
                        if (expectation.Match(form))
                        {
                            found = expectation;
                            _expected.Remove(expectation);
                            break;
                        }
                    }
                }
                Form dialog = form;
                if (found == null)
                {
                    lock (_expected)
                        _unexpected.Add(dialog.GetType().Name + " '" + dialog.Text + "' " + MessageText(dialog));
                    // Cancel closes the stray dialog so the handler that opened it can return; the
                    // failure then surfaces in Pump or Report.
                    dialog.BeginInvoke(new MethodInvoker(() => dialog.DialogResult = DialogResult.Cancel));
                }
                else
                {
                    // Answered from the message loop, so that the answer may open and answer dialogs
                    // of its own.
                    dialog.BeginInvoke(new MethodInvoker(() =>
                    {
                        try
                        {
                            found.Answer(dialog);
                        }
                        catch (Exception ex)
                        {
                            lock (_expected)
                                _unexpected.Add("answering " + dialog.GetType().Name + " failed: " + ex);
                            // A failing answer is recorded and the dialog cancelled, so the step's
                            // failure carries the exception instead of hanging on an open dialog.
                            dialog.DialogResult = DialogResult.Cancel;
                        }
                    }));
                }
            }
        }

        private static string MessageText(Form form)
        {
            if (form.GetType().Name != "MessageBoxForm")
                return string.Empty;
            // Returns the first non-empty string field that differs from the caption, taking it as
            // the message; fields come in reflection order.
            foreach (FieldInfo field in form.GetType().GetFields(Members))
                if (field.FieldType == typeof(string))
                {
                    string value = (string)field.GetValue(form);
                    if (!string.IsNullOrEmpty(value) && value != form.Text)
                        return value;
                }
            return string.Empty;
        }
    }
}
