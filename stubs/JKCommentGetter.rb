# Stand-in for JKCommentGetter.rb, the script that fetches a Jikkyo channel's comments between two
# times from the Jikkyo server, which cannot be reached from here. It reads the channel's comment
# log from jk/<channel>.txt beside it (made-up comments, "<Unix seconds>\t<text>" a line) and
# prints those between start and end as the server's XML, one chat a line, lines ending in CRLF.
#   ruby JKCommentGetter.rb <channel> <start yyyyMMddHHmmss> <end yyyyMMddHHmmss> [options]
require 'time'

channel, start_s, end_s = ARGV
japan = ->(s) { Time.strptime(s + '+0900', '%Y%m%d%H%M%S%z').to_i }
from = japan[start_s]
to = japan[end_s]
log = File.join(__dir__, 'jk', "#{File.basename(channel.to_s)}.txt")
$stdout.binmode
print %(<?xml version="1.0" encoding="UTF-8"?>\r\n<packet>\r\n)
if File.exist?(log)
  no = 0
  File.foreach(log, encoding: 'UTF-8') do |line|
    date, text = line.chomp.split("\t", 2)
    next unless text && date.to_i.between?(from, to)
    no += 1
    print %(<chat thread="1" no="#{no}" date="#{date}" mail="184">#{text.encode(xml: :text)}</chat>\r\n)
  end
end
print "</packet>\r\n"
