// Starts the Telegram Bot API stand-in (the npm package telegram-test-api) on 127.0.0.1:9000,
// or on TELEGRAM_PORT. The bot reaches it through TELEGRAM_API_URL; a user talks through its
// client API (see the README).
const TelegramServer = require('telegram-test-api');

new TelegramServer({ host: '127.0.0.1', port: Number(process.env.TELEGRAM_PORT || 9000), storeTimeout: 3600 })
  .start()
  .then(() => console.log('Telegram Bot API stand-in on 127.0.0.1:' + (process.env.TELEGRAM_PORT || 9000)));
