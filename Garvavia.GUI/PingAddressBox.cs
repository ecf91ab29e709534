/*
 * A composite address box: a HighlightTextBox for input and a small picture box whose image and
 * tooltip report whether the typed text names an existing file, a host that answers ping, or a URL
 * that answers HTTP. Each text change clears the status and restarts a 3000 ms timer. When the
 * timer fires and no check is running, the text passes through any DoneTyping handlers, and a
 * background task checks the result in order: file system, then ping, then HTTP. The task stops
 * early when the file exists, when the text parses as a file URI or path, or when ping succeeds.
 * Every step reports through the Set* status methods, so the last call decides what is shown; HTTP
 * results that arrive after the text has changed are dropped using m_TextChanges.
 */
#region

using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Net;
using System.Net.NetworkInformation;
using System.Threading.Tasks;
using System.Windows.Forms;
using Garvavia.Strings;
using Resources = Garvavia.Strings.Resources;

#endregion

namespace Garvavia.GUI
{
    /// <summary>
    /// A host configures the control through Text, the Do* switches and the highlight passthroughs,
    /// and can rewrite the text before it is checked by handling DoneTyping.
    /// </summary>
    public class PingAddressBox : UserControl
    {
        #region Delegates

        [Serializable]
        public delegate string DoneTypingEventHandler(object sender, string preProcessedText);

        #endregion

        /// <summary>
        /// One Ping instance serves every check. The tick guard allows only one check sequence at a
        /// time, so its Send calls do not overlap. Dispose releases it.
        /// </summary>
        private readonly Ping m_Ping = new Ping();
        /// <summary>
        /// The task of the current check sequence. The timer tick starts a new sequence only when
        /// this is null or completed.
        /// </summary>
        private Task m_AsyncTask;
        /// <summary>
        /// Counts the changes of the text. An HTTP request outlives the task of its check, so its
        /// outcome is shown only when the text has not changed since it was issued.
        /// </summary>
        private int m_TextChanges;
        private IContainer components;
        /// <summary>
        /// The three switches default to true. The background task reads each one at the moment it
        /// reaches that step, so changing a switch during a check affects only the steps not yet
        /// begun.
        /// </summary>
        private bool m_DoFileSystem = true;
        private bool m_DoHttp = true;
        private bool m_DoPing = true;
        private HighlightTextBox URLTextBox;
        private PictureBox StatusPictureBox;
        private Timer PingStartTimer;
        private ToolTip StatusToolTip;

        public PingAddressBox() { InitializeComponent(); }

        #region Events

        /// <summary>
        /// Backing delegate for DoneTyping. The public event's add and remove forward to it.
        /// </summary>
        private event DoneTypingEventHandler m_DoneTyping;

        /// <summary>
        ///     Allows a member to be called after all url typing has come to a stop.
        /// </summary>
        public event DoneTypingEventHandler DoneTyping
        {
            add => m_DoneTyping += value;

            remove => m_DoneTyping -= value;
        }

        /// <summary>
        /// With no subscribers the text comes back unchanged. With several, every handler receives
        /// the same original text, and only the last handler's return value is used, because a
        /// multicast delegate yields its last invocation's result. For example, handlers returning
        /// "a.com" and then "b.com" give "b.com".
        /// </summary>
        private string OnDoneTyping(string text)
        {
            if (m_DoneTyping != null) return m_DoneTyping(this, text);

            return text;
        }

        #endregion

        #region Event Handlers

        #region Interface

        /// <summary>
        /// These forwarders re-raise child-control events as the control's own events. Hosts can
        /// therefore handle clicks, keys, mouse and drag events on PingAddressBox itself; the
        /// wiring is done in InitializeComponent.
        /// </summary>
        private void ChildControl_Click(object sender, EventArgs e) { OnClick(e); }

        private void ChildControl_DoubleClick(object sender, EventArgs e) { OnDoubleClick(e); }

        private void ChildControl_MouseCaptureChanged(object sender, EventArgs e) { OnMouseCaptureChanged(e); }

        private void ChildControl_MouseClick(object sender, MouseEventArgs e) { OnMouseClick(e); }

        private void ChildControl_MouseDoubleClick(object sender, MouseEventArgs e) { OnMouseDoubleClick(e); }

        private void URLTextBox_TextChanged(object sender, EventArgs e)
        {
            // Raises the control's own TextChanged, so hosts see edits made in the inner text box.
            OnTextChanged(e);

            // Incremented before anything else, so an HTTP continuation comparing its snapshot
            // sees the change and drops its outcome.
            m_TextChanges++;

            // The previous result is cleared at once, so a check mark or warning never sits beside
            // text it was not computed for.
            ControlMethods.InvokeOnRequired(this,
                                            () =>
                                            {
                                                StatusPictureBox.Image = null;

                                                StatusToolTip.SetToolTip(StatusPictureBox, string.Empty);
                                            },
                                            ControlMethods.InvokeOptions.Always);

            // Turning the timer off and on again resets its countdown. The tick therefore fires
            // one Interval (3000 ms) after the last change; typing once a second keeps pushing it
            // back.
            PingStartTimer.Enabled = false;

            PingStartTimer.Enabled = true;

            PingStartTimer.Start();
        }

        private void ChildControl_ChangeUICues(object sender, UICuesEventArgs e) { OnChangeUICues(e); }

        private void ChildControl_ControlAdded(object sender, ControlEventArgs e) { OnControlAdded(e); }

        private void ChildControl_ControlRemoved(object sender, ControlEventArgs e) { OnControlRemoved(e); }

        private void ChildControl_HelpRequested(object sender, HelpEventArgs hlpevent) { OnHelpRequested(hlpevent); }

        private void URLTextBox_ImeModeChanged(object sender, EventArgs e) { OnImeModeChanged(e); }

        private void ChildControl_StyleChanged(object sender, EventArgs e) { OnStyleChanged(e); }

        private void ChildControl_DragDrop(object sender, DragEventArgs e) { OnDragDrop(e); }

        private void ChildControl_GiveFeedback(object sender, GiveFeedbackEventArgs e) { OnGiveFeedback(e); }

        private void ChildControl_QueryContinueDrag(object sender, QueryContinueDragEventArgs e)
        {
            OnQueryContinueDrag(e);
        }

        private void ChildControl_SystemColorsChanged(object sender, EventArgs e) { OnSystemColorsChanged(e); }

        /// <summary>
        /// The host's Paint handlers receive the picture box's PaintEventArgs, so the Graphics and
        /// clip rectangle they get belong to the picture box.
        /// </summary>
        private void StatusPictureBox_Paint(object sender, PaintEventArgs e) { OnPaint(e); }

        private void ChildControl_Validated(object sender, EventArgs e) { OnValidated(e); }

        private void ChildControl_Validating(object sender, CancelEventArgs e) { OnValidating(e); }

        private void ChildControl_MouseDown(object sender, MouseEventArgs e) { OnMouseDown(e); }

        private void ChildControl_MouseMove(object sender, MouseEventArgs e) { OnMouseMove(e); }

        private void ChildControl_MouseUp(object sender, MouseEventArgs e) { OnMouseUp(e); }

        private void URLTextBox_KeyDown(object sender, KeyEventArgs e) { OnKeyDown(e); }

        private void URLTextBox_KeyPress(object sender, KeyPressEventArgs e) { OnKeyPress(e); }

        private void URLTextBox_KeyUp(object sender, KeyEventArgs e) { OnKeyUp(e); }

        private void URLTextBox_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e) { OnPreviewKeyDown(e); }

        #endregion

        /// <summary>
        /// A Windows Forms timer ticks on the UI thread, so DoneTyping handlers and the read of
        /// URLTextBox.Text run there. Only the captured processedText crosses to the worker task.
        /// </summary>
        private void PingStartTimer_Tick(object sender, EventArgs e)
        {
            // Makes the timer one-shot; a new tick happens only after another text change or the
            // busy retry below.
            PingStartTimer.Enabled = false;

            // A check is still running, so the timer is re-armed and the text is read on a later
            // tick. The newest text is then checked, not the text present now.
            if (m_AsyncTask != null && !m_AsyncTask.IsCompleted)
            {
                PingStartTimer.Enabled = true;

                return;
            }

            var processedText = OnDoneTyping(URLTextBox.Text);

            // The file, ping and HTTP steps run on a thread-pool task, so the blocking Ping.Send
            // does not freeze the form.
            m_AsyncTask = Task.Factory.StartNew(() =>
            {
                // Returns true only when the file exists. A missing path leaves a "not found"
                // warning and falls through.
                if (DoFileSystem && ProcessFileSystemRequest(processedText)) return;

                try
                {
                    Uri uri;

                    // Uri.IsFile throws for a relative URI, and the catch lets text such as
                    // "example.com" fall through to ping. An absolute path such as
                    // "C:\missing.txt" parses as a file URI and ends the check here. Its "not
                    // found" warning from the file step stays, and no ping is sent.
                    if (Uri.TryCreate(processedText, UriKind.RelativeOrAbsolute, out uri) && uri.IsFile) return;
                }
                catch
                {
                    // ignored
                }

                #region Try Ping

                try
                {
                    // A successful ping ends the sequence. A failed one leaves its warning, which
                    // the HTTP step below replaces.
                    if (DoPing)
                        if (ProcessPing(processedText)) return;
                }
                catch (Exception ex)
                {
                    // The inner exception's message is preferred when there is one, since it
                    // usually names the underlying cause.
                    if (ex.InnerException != null)
                        SetErrorMessage(ex.InnerException.Message);
                    else
                        SetErrorMessage(ex.Message);
                }

                #endregion

                #region Do Http Request

                try
                {
                    // HTTPRequest only starts the request and returns. The response is handled in
                    // a continuation after this task has completed.
                    if (DoHttp) HTTPRequest(processedText);
                }
                catch
                {
                    // ignored
                }

                #endregion
            });
        }

        /// <summary>
        /// Returns true only when File.Exists finds a file; a directory or a missing path gives
        /// false. Any exception is swallowed and also gives false, leaving the waiting status until
        /// a later step replaces it.
        /// </summary>
        private bool ProcessFileSystemRequest(string processedText)
        {
            try
            {
                SetWaitingForFileSystem();

                Uri uri;

                if (Uri.TryCreate(processedText, UriKind.RelativeOrAbsolute, out uri) && uri.IsAbsoluteUri && !uri.IsFile) return false;

                if (File.Exists(processedText))
                {
                    SetFileFoundSuccess();

                    return true;
                }

                // Shown even though the ping and HTTP steps may overwrite it moments later for
                // text that is really a host name.
                SetErrorMessage($"File '{processedText}' not found.");

                return false;
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Returns true only for IPStatus.Success. Every other status sets a warning with a message
        /// from Resources. An exception from Send is swallowed, leaving the waiting status in
        /// place, and false is returned.
        /// </summary>
        private bool ProcessPing(string processedText)
        {
            try
            {
                SetWaitingForPing();

                var actualText = processedText;

                if (actualText.StartsWith("http://")) actualText = processedText.Replace("http://", string.Empty);

                if (actualText.StartsWith("https://")) actualText = processedText.Replace("https://", string.Empty);

                if (actualText.StartsWith("ftp://")) actualText = processedText.Replace("ftp://", string.Empty);

                // Send blocks the worker thread until a reply arrives or the default timeout runs
                // out.
                switch (m_Ping.Send(actualText).Status)
                {
                    case IPStatus.BadDestination:
                        SetErrorMessage(Resources.BadDestinationMessage);
                        break;
                    case IPStatus.BadHeader:
                        SetErrorMessage(Resources.BadHeaderMessage);
                        break;
                    case IPStatus.BadOption:
                        SetErrorMessage(Resources.BadOptionMessage);
                        break;
                    case IPStatus.BadRoute:
                        SetErrorMessage(Resources.BadRouteMessage);
                        break;
                    case IPStatus.DestinationHostUnreachable:
                        SetErrorMessage(Resources.DestinationHostUnreachableMessage);
                        break;
                    case IPStatus.DestinationNetworkUnreachable:
                        SetErrorMessage(Resources.DestinationNetworkUnreachableMessage);
                        break;
                    case IPStatus.DestinationPortUnreachable:
                        SetErrorMessage(Resources.DestinationPortUnreachableMessage);
                        break;
                    case IPStatus.DestinationProtocolUnreachable:
                        SetErrorMessage(Resources.DestinationOrProtocolUnreachableMessage);
                        break;
                    case IPStatus.DestinationScopeMismatch:
                        SetErrorMessage(Resources.DestinationScopeMismatchMessage);
                        break;
                    case IPStatus.DestinationUnreachable:
                        SetErrorMessage(Resources.DestinationUnreachableMessage);
                        break;
                    case IPStatus.HardwareError:
                        SetErrorMessage(Resources.HardwareErrorMessage);
                        break;
                    case IPStatus.IcmpError:
                        SetErrorMessage(Resources.ICMPErrorMessage);
                        break;
                    case IPStatus.NoResources:
                        SetErrorMessage(Resources.NoResourcesMessage);
                        break;
                    case IPStatus.PacketTooBig:
                        SetErrorMessage(Resources.PacketTooBigMessage);
                        break;
                    case IPStatus.ParameterProblem:
                        SetErrorMessage(Resources.ParameterProblemMessage);
                        break;
                    case IPStatus.SourceQuench:
                        SetErrorMessage(Resources.SourceQuenchMessage);
                        break;
                    // The only case that returns true and so skips the HTTP step.
                    case IPStatus.Success:
                        SetPingSuccess();

                        return true;
                    case IPStatus.TimedOut:
                        SetErrorMessage(Resources.TimedOutMessage);
                        break;
                    case IPStatus.TimeExceeded:
                        SetErrorMessage(Resources.TimeExceededMessage);
                        break;
                    case IPStatus.TtlExpired:
                        SetErrorMessage(Resources.TTLExpiredMessage);
                        break;
                    case IPStatus.TtlReassemblyTimeExceeded:
                        SetErrorMessage(Resources.TTLReassemblyTimeMessage);
                        break;
                    case IPStatus.UnrecognizedNextHeader:
                        SetErrorMessage(Resources.UnrecognizedNextHeaderMessage);
                        break;
                    // Any status not listed above gets the generic unknown message.
                    default:
                        SetErrorMessage(Resources.UnknownMessage);
                        break;
                }
            }
            catch
            {
            }

            // Reached for every status except Success, and after any exception.
            return false;
        }

        /// <summary>
        /// Returns true once a request has been started, and false for an invalid URI or a
        /// synchronous exception. The actual outcome is shown later by the continuation. tryCount
        /// counts retries left for name-resolution failures: the default of 2 allows up to three
        /// requests.
        /// </summary>
        private bool HTTPRequest(string address, int tryCount = 2)
        {
            Uri uri = null;

            try
            {
                var newAddress = address;

                if (!newAddress.StartsWith("http://") && !newAddress.StartsWith("https://") && !newAddress.StartsWith("\\"))
                    newAddress = "http://" + newAddress;

                // RelativeOrAbsolute accepts almost any text, so this branch is reached only for
                // strings Uri cannot parse at all.
                if (!Uri.TryCreate(newAddress, UriKind.RelativeOrAbsolute, out uri))
                {
                    SetErrorMessage($"'{address}' is an invalid URI.");

                    return false;
                }

                var client = WebRequest.Create(uri);
                // A snapshot of the change counter, compared in the continuation to detect that
                // the user has typed since this request was issued.
                var textChanges = m_TextChanges;

                // tryCount travels as the async state, so the continuation reads it back through
                // task.AsyncState.
                Task.Factory.FromAsync<WebResponse>(client.BeginGetResponse,
                                                    client.EndGetResponse,
                                                    tryCount)
                    .ContinueWith(task =>
                    {
                        HttpWebResponse httpResponse = null;

                        try
                        {
                            // Result rethrows a failure wrapped in an AggregateException, which is
                            // why the handler below reads InnerException.
                            httpResponse = (HttpWebResponse)task.Result;
                        }
                        catch (Exception ex)
                        {
                            // The text has changed, so nothing is shown and no retry is made.
                            if (textChanges != m_TextChanges) return;

                            // Only name-resolution failures are retried, while retries remain.
                            // Trace with the default: state 2 fails and calls again with 1, state
                            // 1 fails and calls with 0, and the failure at state 0 shows its
                            // message.
                            if ((int)task.AsyncState != 0 && ex.InnerException.Message.Contains("The remote name could not be resolved:"))
                            {
                                // The task has already completed, so this continuation runs
                                // promptly. The new call takes a fresh text-change snapshot.
                                task.ContinueWith(retryTask =>
                                {
                                    HTTPRequest(address, (int)task.AsyncState - 1);
                                });
                            }
                            else
                            {
                                SetErrorMessage(ex.InnerException.Message);
                            }
                        }

                        // Only OK counts as success. Every other recognised status, including
                        // other 2xx codes such as Created, shows the warning image with its own
                        // message. A status not listed leaves the waiting state from the ping
                        // step.
                        if (httpResponse != null && textChanges == m_TextChanges)
                            switch (httpResponse.StatusCode)
                            {
                                case HttpStatusCode.Accepted:
                                    SetErrorMessage(Resources.WebAcceptedMessage);
                                    break;
                                case HttpStatusCode.Ambiguous:
                                    SetErrorMessage(Resources.WebAmbiguousOrMultipleChoicesMessage);
                                    break;
                                case HttpStatusCode.BadGateway:
                                    SetErrorMessage(Resources.WebBadGatewayMessage);
                                    break;
                                case HttpStatusCode.BadRequest:
                                    SetErrorMessage(Resources.WebBadRequestMessage);
                                    break;
                                case HttpStatusCode.Conflict:
                                    SetErrorMessage(Resources.WebConflictMessage);
                                    break;
                                case HttpStatusCode.Continue:
                                    SetErrorMessage(Resources.WebContinueMessage);
                                    break;
                                case HttpStatusCode.Created:
                                    SetErrorMessage(Resources.WebCreatedMessage);
                                    break;
                                case HttpStatusCode.ExpectationFailed:
                                    SetErrorMessage(Resources.WebExpectationFailedMessage);
                                    break;
                                case HttpStatusCode.Forbidden:
                                    SetErrorMessage(Resources.WebForbiddenMessage);
                                    break;
                                case HttpStatusCode.Found:
                                    SetErrorMessage(Resources.WebFoundOrRedirectMessage);
                                    break;
                                case HttpStatusCode.GatewayTimeout:
                                    SetErrorMessage(Resources.WebGatewayTimeoutMessage);
                                    break;
                                case HttpStatusCode.Gone:
                                    SetErrorMessage(Resources.WebGoneMessage);
                                    break;
                                case HttpStatusCode.HttpVersionNotSupported:
                                    SetErrorMessage(Resources.WebHttpWersionNotsupportedMessage);
                                    break;
                                case HttpStatusCode.InternalServerError:
                                    SetErrorMessage(Resources.WebInternalServerErrorMessage);
                                    break;
                                case HttpStatusCode.LengthRequired:
                                    SetErrorMessage(Resources.WebLengthRequiredMessage);
                                    break;
                                case HttpStatusCode.MethodNotAllowed:
                                    SetErrorMessage(Resources.WebMethodNotAllowedMessage);
                                    break;
                                case HttpStatusCode.Moved:
                                    SetErrorMessage(Resources.WebMovedOrMovedPermanentlyMoMessage);
                                    break;
                                case HttpStatusCode.NoContent:
                                    SetErrorMessage(Resources.WebNoContentMessage);
                                    break;
                                case HttpStatusCode.NonAuthoritativeInformation:
                                    SetErrorMessage(Resources.WebNonAuthoritativeInformationMessage);
                                    break;
                                case HttpStatusCode.NotAcceptable:
                                    SetErrorMessage(Resources.WebNotAcceptableMessage);
                                    break;
                                case HttpStatusCode.NotFound:
                                    SetErrorMessage(Resources.WebNotFoundMessage);
                                    break;
                                case HttpStatusCode.NotImplemented:
                                    SetErrorMessage(Resources.WebNotImplementedMessage);
                                    break;
                                case HttpStatusCode.NotModified:
                                    SetErrorMessage(Resources.WebNotModifiedMessage);
                                    break;
                                case HttpStatusCode.OK:
                                    SetURLSuccess();
                                    break;
                                case HttpStatusCode.PartialContent:
                                    SetErrorMessage(Resources.WebPartialContentMessage);
                                    break;
                                case HttpStatusCode.PaymentRequired:
                                    SetErrorMessage(Resources.WebPaymentRequiredMessage);
                                    break;
                                case HttpStatusCode.PreconditionFailed:
                                    SetErrorMessage(Resources.WebPreconditionFailedMessage);
                                    break;
                                case HttpStatusCode.ProxyAuthenticationRequired:
                                    SetErrorMessage(Resources.WebProcyAuthenticationRequiredMessage);
                                    break;
                                case HttpStatusCode.TemporaryRedirect:
                                    SetErrorMessage(Resources.WebRedirectKeepVerbOrTemporaryRedirectMessage);
                                    break;
                                case HttpStatusCode.RedirectMethod:
                                    SetErrorMessage(Resources.WebredirectMethodOrSeeOtherMessage);
                                    break;
                                case HttpStatusCode.RequestedRangeNotSatisfiable:
                                    SetErrorMessage(Resources.WebRequestedRangeNotSatisfiableMessage);
                                    break;
                                case HttpStatusCode.RequestEntityTooLarge:
                                    SetErrorMessage(Resources.WebRequestEntityTooLargeMessage);
                                    break;
                                case HttpStatusCode.RequestTimeout:
                                    SetErrorMessage(Resources.WebRequestTimeoutMessage);
                                    break;
                                case HttpStatusCode.RequestUriTooLong:
                                    SetErrorMessage(Resources.WebRequestUriTooLongMessage);
                                    break;
                                case HttpStatusCode.ResetContent:
                                    SetErrorMessage(Resources.WebResetContentMessage);
                                    break;
                                case HttpStatusCode.ServiceUnavailable:
                                    SetErrorMessage(Resources.WebServiceUnavailableMessage);
                                    break;
                                case HttpStatusCode.SwitchingProtocols:
                                    SetErrorMessage(Resources.WebSwitchingProtocolsMessage);
                                    break;
                                case HttpStatusCode.Unauthorized:
                                    SetErrorMessage(Resources.WebUnathourizedMessage);
                                    break;
                                case HttpStatusCode.UnsupportedMediaType:
                                    SetErrorMessage(Resources.WebUnsupportedMediaTypeMessage);
                                    break;
                                case HttpStatusCode.Unused:
                                    SetErrorMessage(Resources.WebUnusedMessage);
                                    break;
                                case HttpStatusCode.UseProxy:
                                    SetErrorMessage(Resources.WebUseProxyMessage);
                                    break;
                            }

                        // The connection is released only after the status has been read; a closed
                        // response no longer gives its status.
                        httpResponse?.Close();
                    });
            }
            catch (Exception ex)
            {
                // A synchronous failure, such as WebRequest.Create rejecting the URI, is reported
                // at once with its message.
                SetErrorMessage(ex.Message);

                return false;
            }

            return true;
        }

        #endregion

        #region Properties

        #region Service

        #region Overrides

        /// <summary>
        /// Setting Text raises the inner box's TextChanged, which clears the status and restarts
        /// the check timer like typing does.
        /// </summary>
        public override string Text
        {
            get => URLTextBox.Text;

            set => URLTextBox.Text = value;
        }

        #endregion

        /// <summary>
        ///     Determines if the control will do a Ping request.
        /// </summary>
        [Category("Garvavia")]
        [Localizable(true)]
        [Bindable(true)]
        [Description("Determines if the control will do a Ping request.")]
        [DefaultValue(typeof(bool), "true")]
        [Browsable(true)]
        public bool DoPing
        {
            // The backing field defaults to true, matching the DefaultValue attribute, so the
            // designer omits the property unless it is turned off.
            get => m_DoPing;
            set => m_DoPing = value;
        }

        /// <summary>
        ///     Determines if the control will do an HTTP request.
        /// </summary>
        [Category("Garvavia")]
        [Localizable(true)]
        [Bindable(true)]
        [Description("Determines if the control will do an HTTP request.")]
        [DefaultValue(typeof(bool), "true")]
        [Browsable(true)]
        public bool DoHttp
        {
            get => m_DoHttp;
            set => m_DoHttp = value;
        }

        /// <summary>
        ///     Determines if the control will do a file system request.
        /// </summary>
        [Category("Garvavia")]
        [Localizable(true)]
        [Bindable(true)]
        [Description("Determines if the control will do a file system request.")]
        [DefaultValue(typeof(bool), "true")]
        [Browsable(true)]
        public bool DoFileSystem
        {
            get => m_DoFileSystem;
            set => m_DoFileSystem = value;
        }

        #region Passthroughs

        /// <summary>
        ///     Sets the color that a highlighted string should be.
        /// </summary>
        [DefaultValue(typeof(Color), "Color.Blue")]
        [Category("Garvavia Elements")]
        public Color AutoHighlightColor
        {
            // This and the following passthroughs keep no state of their own; they read and write
            // URLTextBox directly.
            get => URLTextBox.AutoHighlightColor;

            set => URLTextBox.AutoHighlightColor = value;
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Editor("System.Windows.Forms.Design.StringCollectionEditor, System.Design, Version=2.0.0.0, "
              + "Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a",
                typeof(System.Drawing.Design.UITypeEditor))]
        public StringCollection HighlightTexts
        {
            get => URLTextBox.HighlightTexts;

            set => URLTextBox.HighlightTexts = value;
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Editor("System.Windows.Forms.Design.StringCollectionEditor, System.Design, Version=2.0.0.0, "
              + "Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a",
                typeof(System.Drawing.Design.UITypeEditor))]
        public StringCollection HighlightRegexs
        {
            get => URLTextBox.HighlightRegexs;

            set => URLTextBox.HighlightRegexs = value;
        }

        [DefaultValue(false)]
        public bool Multiline
        {
            get => URLTextBox.Multiline;

            set => URLTextBox.Multiline = value;
        }

        #endregion

        #endregion

        #endregion

        #region Status Update Methods

        /// <summary>
        /// The Set* methods replace both the image and the tooltip. They are called from worker
        /// tasks, so they go through ControlMethods.InvokeOnRequired. Invalidate makes the picture
        /// box repaint with the new image.
        /// </summary>
        private void SetURLSuccess()
        {
            ControlMethods.InvokeOnRequired(this, () =>
            {
                StatusPictureBox.Image = Resources.CheckMark;
                StatusPictureBox.Invalidate();

                StatusToolTip.SetToolTip(StatusPictureBox, Resources.WebSuccessMessage);
            }, ControlMethods.InvokeOptions.Always);
        }

        private void SetFileFoundSuccess()
        {
            ControlMethods.InvokeOnRequired(this, () =>
            {
                StatusPictureBox.Image = Resources.CheckMark;
                StatusPictureBox.Invalidate();

                StatusToolTip.SetToolTip(StatusPictureBox, Resources.FileFoundSuccessMessage);
            }, ControlMethods.InvokeOptions.Always);
        }

        private void SetPingSuccess()
        {
            ControlMethods.InvokeOnRequired(this, () =>
            {
                StatusPictureBox.Image = Resources.CheckMark;
                StatusPictureBox.Invalidate();

                StatusToolTip.SetToolTip(StatusPictureBox, Resources.PingSuccessMessage);
            }, ControlMethods.InvokeOptions.Always);
        }

        /// <summary>
        /// Shown while the blocking ping runs, so the user can tell a check is in progress.
        /// </summary>
        private void SetWaitingForPing()
        {
            ControlMethods.InvokeOnRequired(this, () =>
            {
                StatusPictureBox.Image = Resources.Loading;
                StatusPictureBox.Invalidate();

                StatusToolTip.SetToolTip(StatusPictureBox, Resources.WaitingForPingMessage);
            }, ControlMethods.InvokeOptions.Always);
        }

        private void SetWaitingForFileSystem()
        {
            ControlMethods.InvokeOnRequired(this, () =>
            {
                StatusPictureBox.Image = Resources.Loading;
                StatusPictureBox.Invalidate();

                StatusToolTip.SetToolTip(StatusPictureBox, Resources.WaitingForFileSystemMessage);
            }, ControlMethods.InvokeOptions.Always);
        }

        /// <summary>
        /// The message becomes the tooltip text verbatim, whether it comes from Resources, a
        /// formatted "not found" string or an exception.
        /// </summary>
        private void SetErrorMessage(string message)
        {
            ControlMethods.InvokeOnRequired(this, () =>
            {
                StatusPictureBox.Image = Resources.Warning;

                StatusToolTip.SetToolTip(StatusPictureBox, message);
            }, ControlMethods.InvokeOptions.Always);
        }

        #endregion

        #region Generated Code

        /// <summary>
        ///     Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // components owns the timer and the tooltip. m_Ping is not added to it, so it is
            // disposed separately below, and only on the managed-dispose path.
            if (disposing && components != null) components.Dispose();

            if (disposing) m_Ping.Dispose();

            base.Dispose(disposing);
        }

        /// <summary>
        ///     Required method for Designer support - do not modify
        ///     the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new Container();
            StatusPictureBox = new PictureBox();
            PingStartTimer = new Timer(components);
            StatusToolTip = new ToolTip(components);
            URLTextBox = new HighlightTextBox();
            ((ISupportInitialize)StatusPictureBox).BeginInit();
            SuspendLayout();
            // 
            // StatusPictureBox
            // 
            StatusPictureBox.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Right;
            StatusPictureBox.Location = new Point(200, 0);
            StatusPictureBox.Margin = new Padding(0);
            StatusPictureBox.Name = "StatusPictureBox";
            StatusPictureBox.Size = new Size(20, 20);
            StatusPictureBox.SizeMode = PictureBoxSizeMode.Zoom;
            StatusPictureBox.TabIndex = 1;
            StatusPictureBox.TabStop = false;
            StatusToolTip.SetToolTip(StatusPictureBox, "Invalid address.");
            StatusPictureBox.Click += ChildControl_Click;
            StatusPictureBox.ControlAdded += ChildControl_ControlAdded;
            StatusPictureBox.ControlRemoved += ChildControl_ControlRemoved;
            StatusPictureBox.DragDrop += ChildControl_DragDrop;
            StatusPictureBox.GiveFeedback += ChildControl_GiveFeedback;
            StatusPictureBox.HelpRequested += ChildControl_HelpRequested;
            StatusPictureBox.Paint += StatusPictureBox_Paint;
            StatusPictureBox.QueryContinueDrag += ChildControl_QueryContinueDrag;
            StatusPictureBox.DoubleClick += ChildControl_DoubleClick;
            StatusPictureBox.MouseClick += ChildControl_MouseClick;
            StatusPictureBox.MouseDoubleClick += ChildControl_MouseDoubleClick;
            StatusPictureBox.MouseCaptureChanged += ChildControl_MouseCaptureChanged;
            StatusPictureBox.MouseDown += ChildControl_MouseDown;
            StatusPictureBox.MouseMove += ChildControl_MouseMove;
            StatusPictureBox.MouseUp += ChildControl_MouseUp;
            StatusPictureBox.ChangeUICues += ChildControl_ChangeUICues;
            StatusPictureBox.StyleChanged += ChildControl_StyleChanged;
            StatusPictureBox.SystemColorsChanged += ChildControl_SystemColorsChanged;
            StatusPictureBox.Validating += ChildControl_Validating;
            StatusPictureBox.Validated += ChildControl_Validated;
            // 
            // PingStartTimer
            // 
            PingStartTimer.Interval = 3000;
            PingStartTimer.Tick += PingStartTimer_Tick;
            // 
            // URLTextBox
            // 
            URLTextBox.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            URLTextBox.AutoHighlightColor = Color.Blue;
            URLTextBox.Location = new Point(0, 0);
            URLTextBox.Margin = new Padding(0);
            URLTextBox.Multiline = false;
            URLTextBox.Name = "URLTextBox";
            URLTextBox.Size = new Size(200, 20);
            URLTextBox.TabIndex = 0;
            URLTextBox.TextChanged += URLTextBox_TextChanged;
            URLTextBox.Click += ChildControl_Click;
            URLTextBox.ControlAdded += ChildControl_ControlAdded;
            URLTextBox.ControlRemoved += ChildControl_ControlRemoved;
            URLTextBox.DragDrop += ChildControl_DragDrop;
            URLTextBox.GiveFeedback += ChildControl_GiveFeedback;
            URLTextBox.HelpRequested += ChildControl_HelpRequested;
            URLTextBox.QueryContinueDrag += ChildControl_QueryContinueDrag;
            URLTextBox.DoubleClick += ChildControl_DoubleClick;
            URLTextBox.KeyDown += URLTextBox_KeyDown;
            URLTextBox.KeyPress += URLTextBox_KeyPress;
            URLTextBox.KeyUp += URLTextBox_KeyUp;
            URLTextBox.MouseClick += ChildControl_MouseClick;
            URLTextBox.MouseDoubleClick += ChildControl_MouseDoubleClick;
            URLTextBox.MouseCaptureChanged += ChildControl_MouseCaptureChanged;
            URLTextBox.MouseDown += ChildControl_MouseDown;
            URLTextBox.MouseMove += ChildControl_MouseMove;
            URLTextBox.MouseUp += ChildControl_MouseUp;
            URLTextBox.PreviewKeyDown += URLTextBox_PreviewKeyDown;
            URLTextBox.ChangeUICues += ChildControl_ChangeUICues;
            URLTextBox.StyleChanged += ChildControl_StyleChanged;
            URLTextBox.SystemColorsChanged += ChildControl_SystemColorsChanged;
            URLTextBox.Validating += ChildControl_Validating;
            URLTextBox.Validated += ChildControl_Validated;
            URLTextBox.ImeModeChanged += URLTextBox_ImeModeChanged;
            // 
            // PingAddressBox
            // 
            Controls.Add(StatusPictureBox);
            Controls.Add(URLTextBox);
            Name = "PingAddressBox";
            Size = new Size(220, 20);
            ((ISupportInitialize)StatusPictureBox).EndInit();
            ResumeLayout(false);
        }

        #endregion
    }
}
