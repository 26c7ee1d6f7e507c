// Runs a sync from code with the sync component that has no window, and prints each uploaded
// row's columns and each message, for example:
//   mono Example.exe "-c dsn=test_remote -e sv=def;scn=on"
using System;
using DbmlsyncCOM;
using Microsoft.VisualBasic;

class Example
{
    static void Main(string[] args)
    {
        Dbmlsync dbmlsync = (Dbmlsync)Interaction.CreateObject("DbmlsyncCOM.Dbmlsync");
        dbmlsync.UploadRow += rowData =>
        {
            for (int i = 0; i < rowData.ColumnCount; i++)
            {
                Console.WriteLine(rowData.TableName + "." + rowData[i] + ": " + rowData.get_ColumnValue(i));
            }
        };
        dbmlsync.Message += (msgClass, msgId, msg) => Console.WriteLine(msgClass + " " + msgId + ": " + msg);
        dbmlsync.Run(args[0]);
    }
}
