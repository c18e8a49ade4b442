// The start: launches the app on the phone stand-in, prints what it shows, then runs each line of
// standard input (see README) and prints what that line did.
using System;

var phone = EVSAVIK.Phone.Phone.Start();
Console.Write(phone.Output());
string line;
while ((line = Console.ReadLine()) != null)
    if (line.Trim().Length > 0) Console.Write(phone.Feed(line));
