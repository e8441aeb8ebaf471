// Stand-in for MSMQ and its client, System.Messaging. MSMQ is a Windows service, and Mono's own
// System.Messaging fails here: its Exists answers only for queues the same process opened, and a
// Peek that times out raises Generic, not IOTimeout. Each queue is a folder under the folder that
// MSMQ_ROOT names (default: msmq under the temp folder), and each message a file in it, read in
// the order sent, so that processes on this machine share the queues.
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading;
using System.Xml;
using System.Xml.Serialization;

namespace System.Messaging
{
   /// <summary>
   /// Send formats the body with the message's own formatter or else the queue's, binary-serializes
   /// the whole message to a .tmp file and renames it to .msg, so readers only list finished files.
   /// Read polls every 50 ms in ordinal name order and, when removing, first renames the file to
   /// .taken so only one reader gets it. Body is decoded lazily with the queue's formatter, which
   /// is attached to the message on read.
   /// </summary>
   public enum MessageQueueErrorCode { IOTimeout }
   public enum MessageQueueTransactionType { None }
   public enum EncryptionAlgorithm { None, Rc2 }
   public enum MessagePriority { Normal }

   public class MessageQueueException : Exception
   {
      public MessageQueueException(MessageQueueErrorCode code) : base(code.ToString())
      {
         MessageQueueErrorCode = code;
      }

      public MessageQueueErrorCode MessageQueueErrorCode { get; }
   }

   public class MessagePropertyFilter
   {
      public void SetAll()
      {
         // Every property of a message is always read here.
      }
   }

   public interface IMessageFormatter
   {
      void Write(Stream stream, object obj);
      object Read(Stream stream);
   }

   public class BinaryMessageFormatter : IMessageFormatter
   {
      public void Write(Stream stream, object obj)
      {
         new BinaryFormatter().Serialize(stream, obj);
      }

      public object Read(Stream stream)
      {
         return new BinaryFormatter().Deserialize(stream);
      }
   }

   public class XmlMessageFormatter : IMessageFormatter
   {
      public Type[] TargetTypes { get; set; } = new Type[0];

      public void Write(Stream stream, object obj)
      {
         new XmlSerializer(obj.GetType()).Serialize(stream, obj);
      }

      public object Read(Stream stream)
      {
         var reader = XmlReader.Create(stream);
         foreach (var type in TargetTypes)
         {
            var serializer = new XmlSerializer(type);
            if (serializer.CanDeserialize(reader))
            {
               return serializer.Deserialize(reader);
            }
         }
         throw new InvalidOperationException("The message body is none of the target types.");
      }
   }

   [Serializable]
   public class Message
   {
      [NonSerialized] private object body;
      [NonSerialized] private MessageQueue responseQueue;
      private string responsePath;
      internal byte[] BodyBytes;

      public Message(object body)
      {
         this.body = body;
      }

      public object Body
      {
         get
         {
            if (body == null && BodyBytes != null)
            {
               body = Formatter.Read(BodyStream);
            }
            return body;
         }
      }

      public Stream BodyStream => new MemoryStream(BodyBytes);
      public string Id { get; internal set; }
      public string Label { get; set; } = "";
      public string CorrelationId { get; set; }
      public MessagePriority Priority { get; set; }
      /// <summary>
      /// Encryption is only recorded in this stub and the message is written unencrypted, unlike
      /// MSMQ, which encrypts the message when this is set.
      /// </summary>
      public bool UseEncryption { get; set; }
      public EncryptionAlgorithm EncryptionAlgorithm { get; set; }
      [field: NonSerialized] public IMessageFormatter Formatter { get; set; }

      public MessageQueue ResponseQueue
      {
         get
         {
            if (responseQueue == null && responsePath != null)
            {
               responseQueue = new MessageQueue(responsePath);
            }
            return responseQueue;
         }
         set
         {
            responseQueue = value;
            responsePath = value?.Path;
         }
      }
   }

   public class MessageQueue
   {
      private static long sent;

      public MessageQueue(string path)
      {
         Path = path;
      }

      public string Path { get; }
      public string QueueName => Path.Substring(Path.IndexOf('\\') + 1);
      public IMessageFormatter Formatter { get; set; } = new XmlMessageFormatter();
      public MessagePropertyFilter MessageReadPropertyFilter { get; set; }

      private static string Folder(string path)
      {
         var root = Environment.GetEnvironmentVariable("MSMQ_ROOT");
         if (string.IsNullOrEmpty(root))
         {
            root = IO.Path.Combine(IO.Path.GetTempPath(), "msmq");
         }
         var name = path.Substring(path.IndexOf('\\') + 1);
         return IO.Path.Combine(root, name.Replace('\\', IO.Path.DirectorySeparatorChar));
      }

      public static bool Exists(string path)
      {
         return Directory.Exists(Folder(path));
      }

      public static MessageQueue Create(string path)
      {
         // A queue that already exists is simply returned here without error, unlike
         // System.Messaging, whose Create throws a MessageQueueException.
         Directory.CreateDirectory(Folder(path));
         return new MessageQueue(path);
      }

      public void Send(object obj)
      {
         var message = obj as Message ?? new Message(obj);
         var body = new MemoryStream();
         (message.Formatter ?? Formatter).Write(body, message.Body);
         message.BodyBytes = body.ToArray();
         var number = Interlocked.Increment(ref sent);
         var guid = Guid.NewGuid();
         message.Id = guid + "\\" + number;
         // Named by time and then number, so that the files sort in the order sent.
         var file = IO.Path.Combine(Folder(Path), $"{DateTime.UtcNow.Ticks:D19}-{number:D10}-{guid}");
         using (var stream = File.Create(file + ".tmp"))
         {
            new BinaryFormatter().Serialize(stream, message);
         }
         File.Move(file + ".tmp", file + ".msg");
      }

      public Message Peek(TimeSpan timeout)
      {
         return Read(timeout, false);
      }

      public Message Receive(TimeSpan timeout)
      {
         return Read(timeout, true);
      }

      public Message Receive(MessageQueueTransactionType transactionType)
      {
         return Read(TimeSpan.MaxValue, true);
      }

      private Message Read(TimeSpan timeout, bool remove)
      {
         var watch = Stopwatch.StartNew();
         while (true)
         {
            var files = Directory.GetFiles(Folder(Path), "*.msg").OrderBy(f => f, StringComparer.Ordinal);
            foreach (var file in files)
            {
               var taken = remove ? file + ".taken" : file;
               try
               {
                  if (remove)
                  {
                     File.Move(file, taken);
                  }
                  Message message;
                  using (var stream = File.OpenRead(taken))
                  {
                     message = (Message)new BinaryFormatter().Deserialize(stream);
                  }
                  if (remove)
                  {
                     File.Delete(taken);
                  }
                  message.Formatter = Formatter;
                  return message;
               }
               catch (FileNotFoundException)
               {
                  // Another reader took this message first.
               }
            }
            if (watch.Elapsed >= timeout)
            {
               throw new MessageQueueException(MessageQueueErrorCode.IOTimeout);
            }
            Thread.Sleep(50);
         }
      }
   }
}
