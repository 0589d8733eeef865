/*
 * Sends one notification to a single device token. The system shows the title and body, and the
 * conversation fields are packed as one JSON string under "serializedJson". High priority is
 * requested on both Android and APNs.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using FirebaseAdmin.Messaging;
using Newtonsoft.Json;

namespace FcmV1
{
    public class NotificacaoChamar192
    {
        public NotificacaoChamar192(IFcmHelper helper)
        {
            Helper = helper;
        }

        public string RegistrationId { get; set; }
        public string Titulo { get; set; }
        public string Corpo { get; set; }
        public Guid CodConversaMensagem { get; set; }
        public DateTime HorarioRegistro { get; set; }
        public string Mensagem { get; set; }
        public int Tstamp { get; set; }
        public IFcmHelper Helper { get; }

        public async Task Enviar()
        {
            try
            {
                // This anonymous object is serialized with Newtonsoft defaults, giving keys
                // CodConversaMensagem, HorarioRegistro, Mensagem and Tstamp. The receiver must
                // parse this single data entry to read the fields.
                var conteudo = new { CodConversaMensagem, HorarioRegistro, Mensagem, Tstamp };

                var message = new Message
                {
                    Notification = new Notification
                    {
                        Title = Titulo,
                        Body = Corpo,
                    },
                    Data = new Dictionary<string, string>
                    { 
                        { "serializedJson", JsonConvert.SerializeObject(conteudo) } 
                    },
                    Token = RegistrationId,
                    Android = new AndroidConfig()
                    {
                        Priority = Priority.High
                    },
                    Apns = new ApnsConfig()
                    {
                        Headers = new Dictionary<string, string>
                        {
                            { "apns-priority", "10" }
                        }
                    }
                };

                // Errors from Sender are already FcmException; the catch below wraps them again
                // with the same message.
                await Sender.SendMessage(Helper, message);
            }
            catch (Exception ex)
            {
                throw new FcmException(ex.Message);
            }
        }
    }
}
