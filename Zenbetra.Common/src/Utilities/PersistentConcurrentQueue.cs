using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;

namespace Zenbetra.Common.Utilities
{
    /// <summary>
    /// A thread-safe FIFO queue whose content is kept in a file, so that what was queued outlives a
    /// restart of the add-in. The file is a journal of lines: "+" and the JSON of an enqueued item,
    /// or "-" for a dequeue. It is rewritten with only the live items when the dequeues outnumber
    /// them, and by Reverse and Clear.
    /// </summary>
    public class PersistentConcurrentQueue<T>
    {
        private readonly object _lock = new object();
        private readonly string _filePath;
        private readonly LinkedList<T> _items = new LinkedList<T>();
        private int _dequeuedInFile;

        public PersistentConcurrentQueue(string filePath)
        {
            _filePath = filePath;
            string folder = Path.GetDirectoryName(Path.GetFullPath(filePath));
            Directory.CreateDirectory(folder);
            if (File.Exists(filePath))
            {
                foreach (string line in File.ReadAllLines(filePath))
                {
                    if (line.StartsWith("+"))
                    {
                        try
                        {
                            _items.AddLast(JsonConvert.DeserializeObject<T>(line.Substring(1)));
                        }
                        catch (JsonException)
                        {
                            // A line cut short when the process ended during a write.
                        }
                    }
                    else if (line.StartsWith("-") && _items.Count > 0)
                        _items.RemoveFirst();
                }
            }
            Rewrite();
        }

        public int Count
        {
            get { lock (_lock) return _items.Count; }
        }

        public bool IsEmpty
        {
            get { return Count == 0; }
        }

        public void Enqueue(T item)
        {
            lock (_lock)
            {
                _items.AddLast(item);
                File.AppendAllText(_filePath, "+" + JsonConvert.SerializeObject(item) + "\n");
            }
        }

        public bool TryDequeue(out T result)
        {
            lock (_lock)
            {
                if (_items.Count == 0)
                {
                    result = default(T);
                    return false;
                }
                result = _items.First.Value;
                _items.RemoveFirst();
                _dequeuedInFile++;
                if (_dequeuedInFile > _items.Count)
                    Rewrite();
                else
                    File.AppendAllText(_filePath, "-\n");
                return true;
            }
        }

        public bool TryPeek(out T result)
        {
            lock (_lock)
            {
                result = _items.Count > 0 ? _items.First.Value : default(T);
                return _items.Count > 0;
            }
        }

        public bool TryPeekLast(out T result)
        {
            lock (_lock)
            {
                result = _items.Count > 0 ? _items.Last.Value : default(T);
                return _items.Count > 0;
            }
        }

        /// <summary>Reverses the order of the queued items in place.</summary>
        public void Reverse()
        {
            lock (_lock)
            {
                var reversed = _items.Reverse().ToList();
                _items.Clear();
                foreach (T item in reversed)
                    _items.AddLast(item);
                Rewrite();
            }
        }

        public void Clear()
        {
            lock (_lock)
            {
                _items.Clear();
                Rewrite();
            }
        }

        private void Rewrite()
        {
            string temp = _filePath + ".tmp";
            File.WriteAllLines(temp, _items.Select(item => "+" + JsonConvert.SerializeObject(item)));
            if (File.Exists(_filePath))
                File.Delete(_filePath);
            File.Move(temp, _filePath);
            _dequeuedInFile = 0;
        }
    }
}
