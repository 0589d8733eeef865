/*
 * Sends one FCM message through a FirebaseApp named by the helper and returns the message id from
 * SendAsync. The app is built from the credential JSON, with the proxy factory when a proxy is
 * configured. A process-wide semaphore lets only one send run at a time, because each call creates
 * the named app and deletes it again in finally.
 */
using Google.Apis.Auth.OAuth2;
using System;
using System.Threading;
using System.Threading.Tasks;
using FirebaseAdmin;
using FirebaseAdmin.Messaging;

namespace FcmV1
{
    public class Sender
    {
        /// <summary>
        /// A count of 1 makes this a mutex across all helpers and callers. Without it, two calls
        /// could race to create or delete the same app name.
        /// </summary>
        private static readonly SemaphoreSlim AppLock = new SemaphoreSlim(1, 1);
        public static async Task<string> SendMessage(IFcmHelper helper, Message message)
        {
            FirebaseApp app = null;
            await AppLock.WaitAsync();

            try
            {
                // GetInstance returns null when no app has this name. An app already registered
                // under the name is used, and it is deleted below as well.
                app = FirebaseApp.GetInstance(helper.InstanceName);

                if (app == null)
                {
                    // Existe configuração de proxy? 
                    if (helper.IsProxyConfigured)
                    {
                        var httpClientFactory = new ProxyAwareHttpClientFactory(helper.Domain, helper.User, helper.Password, helper.ProxyUri);

                        var googleCredential = GoogleCredential.FromJson(helper.Credential);
                        // The credential gets the same factory, so OAuth token requests also go
                        // through the proxy, not just the FCM calls.
                        googleCredential = googleCredential.CreateWithHttpClientFactory(httpClientFactory);

                        var appOptions = new AppOptions()
                        {
                            Credential = googleCredential,
                            HttpClientFactory = httpClientFactory,
                        };

                        app = FirebaseApp.Create(appOptions, helper.InstanceName);
                    }
                    else
                    {
                        app = FirebaseApp.Create(new AppOptions()
                        {
                            Credential = GoogleCredential.FromJson(helper.Credential),
                        }, helper.InstanceName);
                    }
                }

                return await FirebaseMessaging.GetMessaging(app).SendAsync(message);
            }
            catch (Exception ex)
            {
                // Credential, app and send errors all leave as FcmException carrying only the
                // message.
                throw new FcmException(ex.Message);
            }
            finally
            {
                // Deleting frees the name, so the next call's Create does not clash with it. app
                // stays null if lookup or creation threw, and then nothing is deleted.
                app?.Delete();
                AppLock.Release();
            }
        }
    }
}
